/*
 * Builds a report PDF and returns its bytes. Three private methods each load the state shapes
 * through a fresh ShapeReader, draw them with RenderImage into a new MemoryStream and store that
 * stream on the model as Grafica_1, Grafica_2 or Grafica_3. The first map outlines the states and
 * overlays location results, and the other two fill each state from a retained-sum or
 * retained-premium color scale with a five-row legend. GeneraDocumento runs these and the PML
 * charts first, then picks static text by Ramo and hands the model to ReportPDF.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using DotSpatial.Data;
using GeoAPI.Geometries;
using System.IO;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using NorroRo.Common;
using NorroRo.Locale;
using NorroRo.Common.PDF;
using Microsoft.Extensions.Logging;
using NorroRo.Common.Interfaces;

namespace NorroRo.PDF.Reporte
{
    /// <summary>
    /// Holds only the logger and the location-results helper; everything produced for a report is
    /// written onto the ReporteModel passed in.
    /// </summary>
    public class GenerateDocument
    {

        private readonly ILogger logger;
        /// <summary>
        /// Handed to each ShapeReader that the map methods create.
        /// </summary>
        private readonly IResultadosUbicacionesHelper resultadosUbicaciones;
        public GenerateDocument(ILogger _logger, IResultadosUbicacionesHelper resultadosUbicaciones)
        {
            logger = _logger;
            this.resultadosUbicaciones = resultadosUbicaciones;
        }
        /// <summary>
        /// Draws the base map: every state outline, the location results from ShapeReader, two sea
        /// labels, a name label per state and a title box in the top right corner. The finished
        /// stream becomes Grafica_1.
        /// </summary>
        private void GeneraGrafica_1(ref ReporteModel reporteModel)
        {
            // A new stream per call; RenderImage receives it by reference, and GuardarImagen
            // writes the image into it before it is stored on the model.
            System.IO.Stream fsImagen = new System.IO.MemoryStream();
            ShapeReader shapeFile = new ShapeReader(resultadosUbicaciones);
            shapeFile.LoadBaseShapes();


            ShapeObjects mapa = shapeFile.GetInformacionBaseEstados();
            RenderImage render = new RenderImage(ref fsImagen);
            // The canvas uses the model's chart size, the same size every shape is built for
            // below, so outlines, centroids and projected labels share one pixel space.
            render.CreateBaseImage(reporteModel.Width_Grafica, reporteModel.Heigth_Grafica, 50, 50);
            for (int i = 0; i < mapa.drawObjects.Count; i++)
            {
                // Build projects the object into the chart size against the whole map boundary, so
                // all states share one scale; Poligonos and the Centroid used by the label loop
                // are read only after this call.
                mapa.drawObjects[i].Build(reporteModel.Width_Grafica, reporteModel.Heigth_Grafica, mapa.boundary);

                foreach (PointF[] pointF in mapa.drawObjects[i].Poligonos)
                {
                    render.DrawPolygon(pointF, new Pen(Color.Black, .5f));
                }
            }
            // Drawn after the outlines, so the result markers sit above the state borders.
            shapeFile.DrawInformacionResultados(render);
            // FixCoordinate projects a fixed map coordinate through the same boundary and chart
            // size as the shapes, so the sea labels stay in place when the chart size changes.
            render.DrawText("Golfo \n de México", ShapeObjects.FixCoordinate(mapa.boundary, new Boundary(reporteModel.Width_Grafica, reporteModel.Heigth_Grafica), new Coordinate(-94.30, 22.06000)), new Font("Arial", 12, FontStyle.Bold), null);
            render.DrawText("Oceano Pacífico", ShapeObjects.FixCoordinate(mapa.boundary, new Boundary(reporteModel.Width_Grafica, reporteModel.Heigth_Grafica), new Coordinate(-107.86, 17.68)), new Font("Arial", 12, FontStyle.Bold), null);
            // Column 1 of each feature row holds the state name, and Corrige_Estado swaps known
            // variant spellings for display. Labels come after all polygons and results, so
            // nothing covers them.
            for (int i = 0; i < mapa.drawObjects.Count; i++)
                render.DrawText(DataBuild.Corrige_Estado(mapa.drawObjects[i].IFeature.DataRow[1].ToString()), mapa.drawObjects[i].Centroid, new Font("Arial", 10, FontStyle.Bold), null);


            // Both box units derive from the width, so the title box scales with width only. With
            // a width of 1000 each unit is 10: the box spans x 700 to 950 and y 50 to 190, with
            // the company name at (710, 60) and the portfolio name at (710, 100).
            float sizeBox_width = reporteModel.Width_Grafica / 100;
            float sizeBox_height = reporteModel.Width_Grafica / 100;

            PointF[] box_area = new PointF[4];
            box_area[0] = new PointF(reporteModel.Width_Grafica - sizeBox_width * 5, sizeBox_height * 5);
            box_area[1] = new PointF(reporteModel.Width_Grafica - sizeBox_width * 30, sizeBox_height * 5);
            box_area[2] = new PointF(reporteModel.Width_Grafica - sizeBox_width * 30, sizeBox_height * 19);
            box_area[3] = new PointF(reporteModel.Width_Grafica - sizeBox_width * 5, sizeBox_height * 19);
            render.DrawPolygon(box_area, new Pen(Color.Black, 1f));
            render.DrawText(reporteModel.Nombre_Empresa, new PointF(reporteModel.Width_Grafica - sizeBox_width * 29, sizeBox_height * 6), new Font("Arial", 14, FontStyle.Bold), null);
            render.DrawText(reporteModel.Nombre_Cartera, new PointF(reporteModel.Width_Grafica - sizeBox_width * 29, sizeBox_height * 10), new Font("Arial", 12, FontStyle.Bold), null);

            // The validity line starts at W - 28u and sits beside a marker circle at W - 29u, both
            // about 14 units down.
            render.DrawText("Vigencia " + reporteModel.Fecha_Corte, new PointF(reporteModel.Width_Grafica - sizeBox_width * 28, sizeBox_height * 14), new Font("Arial", 10), null);
            var brusBordeCirculo = new SolidBrush(Color.FromArgb(20, 173, 234));
            Boundary boundaryCirculo = new Boundary(render.Width, render.Heigth);
            // The outline is drawn first and the fill second, at the same point and size 7, using
            // the blue brush built above.
            render.DrawCircle(new PointF(reporteModel.Width_Grafica - sizeBox_width * 29, sizeBox_height * 14.5f), 7, new Pen(Color.Black, 2));
            render.FillCircle(new PointF(reporteModel.Width_Grafica - sizeBox_width * 29, sizeBox_height * 14.5f), 7, brusBordeCirculo);

            render.GuardarImagen();
            // The model takes over the stream; it is not disposed here.
            reporteModel.Grafica_1 = fsImagen;
        }

        /// <summary>
        /// Colors each state from the retained-sum configuration, then adds sea labels, state
        /// labels and a title box with a five-row legend from GetEscalasSumaRenida. The image goes
        /// to Grafica_2.
        /// </summary>
        private void GeneraGrafica_2(ref ReporteModel reporteModel)
        {
            System.IO.Stream fsImagen = new System.IO.MemoryStream();
            ShapeReader shapeFile = new ShapeReader(resultadosUbicaciones);
            shapeFile.LoadBaseShapes();


            ShapeObjects mapa = shapeFile.GetInformacionBaseEstados();
            RenderImage render = new RenderImage(ref fsImagen);
            render.CreateBaseImage(reporteModel.Width_Grafica, reporteModel.Heigth_Grafica, 50, 50);
            // One configuration list is computed from the model's insurable sums before any
            // drawing and searched per polygon below.
            List<Configuracion_Estado> configuracion_Estados = reporteModel.Recupera_ConfiguracionSumaRetenida(reporteModel.sumasAsegurables.SumasAsegurables);
            for (int i = 0; i < mapa.drawObjects.Count; i++)
            {
                mapa.drawObjects[i].Build(reporteModel.Width_Grafica, reporteModel.Heigth_Grafica, mapa.boundary);

                foreach (PointF[] pointF in mapa.drawObjects[i].Poligonos)
                {
                    // Column 0 of the feature row is the state key matched against CVE_ENT. If
                    // nothing matches, FirstOrDefault returns null and the Color access below
                    // throws, so every state in the shape data needs a configuration entry.
                    string keyt_estado = mapa.drawObjects[i].IFeature.DataRow[0].ToString();
                    var estado = configuracion_Estados.FirstOrDefault(x => x.CVE_ENT == keyt_estado);
                    // Color needs at least three components, used as red, green and blue, and each
                    // must be 0 to 255 or Color.FromArgb throws.
                    Brush brushA = new SolidBrush(Color.FromArgb(estado.Color[0], estado.Color[1], estado.Color[2]));
                    render.FillPolygon(pointF, brushA);
                    // The outline is drawn over the fill so borders stay visible between colored
                    // states.
                    render.DrawPolygon(pointF, new Pen(Color.Black, .5f));
                }
            }
            render.DrawText("Golfo \n de México", ShapeObjects.FixCoordinate(mapa.boundary, new Boundary(reporteModel.Width_Grafica, reporteModel.Heigth_Grafica), new Coordinate(-94.30, 22.06000)), new Font("Arial", 12, FontStyle.Bold), null);
            render.DrawText("Oceano Pacífico", ShapeObjects.FixCoordinate(mapa.boundary, new Boundary(reporteModel.Width_Grafica, reporteModel.Heigth_Grafica), new Coordinate(-107.86, 17.68)), new Font("Arial", 12, FontStyle.Bold), null);
            for (int i = 0; i < mapa.drawObjects.Count; i++)
                render.DrawText(DataBuild.Corrige_Estado(mapa.drawObjects[i].IFeature.DataRow[1].ToString()), mapa.drawObjects[i].Centroid, new Font("Arial", 10, FontStyle.Bold), null);


            //Info

            float width_percent = reporteModel.Width_Grafica / 100;
            // As in the first map, both units come from the width. With a width of 1000 the info
            // box spans x 700 to 970 and y 50 to 250, tall enough for the title lines and five
            // legend rows.
            float height_percent = reporteModel.Width_Grafica / 100;

            PointF[] box_area = new PointF[4];
            box_area[0] = new PointF(reporteModel.Width_Grafica - width_percent * 3, height_percent * 5);
            box_area[1] = new PointF(reporteModel.Width_Grafica - width_percent * 30, height_percent * 5);
            box_area[2] = new PointF(reporteModel.Width_Grafica - width_percent * 30, height_percent * 25);
            box_area[3] = new PointF(reporteModel.Width_Grafica - width_percent * 3, height_percent * 25);
            render.DrawPolygon(box_area, new Pen(Color.Black, 1f));
            render.DrawText(reporteModel.Nombre_Empresa, new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 6), new Font("Arial", 14, FontStyle.Bold), null);
            render.DrawText(reporteModel.Nombre_Cartera, new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 9), new Font("Arial", 12, FontStyle.Bold), null);

            // The legend indexes entries 0 to 4 directly, so this list must hold at least five
            // scales; any beyond five are not drawn.
            var escalas = reporteModel.GetEscalasSumaRenida(reporteModel.sumasAsegurables.SumasAsegurables);
            render.DrawText("Suma Retenida", new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 12), new Font("Arial", 11), null);
            box_area = new PointF[4];
            // Each swatch is 2 units wide (W - 29u to W - 27u) and 1.5 units tall, and rows step
            // down 2 units. With a width of 1000 the first swatch covers y 145 to 160 and the last
            // y 225 to 240, and the label starts just right of it at W - 26.7u.
            box_area[0] = new PointF(reporteModel.Width_Grafica - width_percent * 27, height_percent * 16);
            box_area[1] = new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 16);
            box_area[2] = new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 14.5f);
            box_area[3] = new PointF(reporteModel.Width_Grafica - width_percent * 27, height_percent * 14.5f);
            render.DrawText(escalas[0].Leyenda, new PointF(reporteModel.Width_Grafica - width_percent * 26.7f, height_percent * 14.5f), new Font("Arial", 11), null);
            // The swatch is filled before its thin outline so the border stays on top.
            render.FillPolygon(box_area, new SolidBrush(Color.FromArgb(escalas[0].Color[0], escalas[0].Color[1], escalas[0].Color[2])));
            render.DrawPolygon(box_area, new Pen(Color.Black, .5f));


            box_area = new PointF[4];
            box_area[0] = new PointF(reporteModel.Width_Grafica - width_percent * 27, height_percent * 18);
            box_area[1] = new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 18);
            box_area[2] = new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 16.5f);
            box_area[3] = new PointF(reporteModel.Width_Grafica - width_percent * 27, height_percent * 16.5f);
            render.DrawText(escalas[1].Leyenda, new PointF(reporteModel.Width_Grafica - width_percent * 26.7f, height_percent * 16.5f), new Font("Arial", 11), null);
            render.FillPolygon(box_area, new SolidBrush(Color.FromArgb(escalas[1].Color[0], escalas[1].Color[1], escalas[1].Color[2])));
            render.DrawPolygon(box_area, new Pen(Color.Black, .5f));


            box_area = new PointF[4];
            box_area[0] = new PointF(reporteModel.Width_Grafica - width_percent * 27, height_percent * 20);
            box_area[1] = new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 20);
            box_area[2] = new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 18.5f);
            box_area[3] = new PointF(reporteModel.Width_Grafica - width_percent * 27, height_percent * 18.5f);
            render.DrawText(escalas[2].Leyenda, new PointF(reporteModel.Width_Grafica - width_percent * 26.7f, height_percent * 18.5f), new Font("Arial", 11), null);
            render.FillPolygon(box_area, new SolidBrush(Color.FromArgb(escalas[2].Color[0], escalas[2].Color[1], escalas[2].Color[2])));
            render.DrawPolygon(box_area, new Pen(Color.Black, .5f));

            box_area = new PointF[4];
            box_area[0] = new PointF(reporteModel.Width_Grafica - width_percent * 27, height_percent * 22);
            box_area[1] = new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 22);
            box_area[2] = new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 20.5f);
            box_area[3] = new PointF(reporteModel.Width_Grafica - width_percent * 27, height_percent * 20.5f);
            render.DrawText(escalas[3].Leyenda, new PointF(reporteModel.Width_Grafica - width_percent * 26.7f, height_percent * 20.5f), new Font("Arial", 11), null);
            render.FillPolygon(box_area, new SolidBrush(Color.FromArgb(escalas[3].Color[0], escalas[3].Color[1], escalas[3].Color[2])));
            render.DrawPolygon(box_area, new Pen(Color.Black, .5f));


            box_area = new PointF[4];
            box_area[0] = new PointF(reporteModel.Width_Grafica - width_percent * 27, height_percent * 24);
            box_area[1] = new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 24);
            box_area[2] = new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 22.5f);
            box_area[3] = new PointF(reporteModel.Width_Grafica - width_percent * 27, height_percent * 22.5f);
            render.DrawText(escalas[4].Leyenda, new PointF(reporteModel.Width_Grafica - width_percent * 26.7f, height_percent * 22.5f), new Font("Arial", 11), null);
            render.FillPolygon(box_area, new SolidBrush(Color.FromArgb(escalas[4].Color[0], escalas[4].Color[1], escalas[4].Color[2])));
            render.DrawPolygon(box_area, new Pen(Color.Black, .5f));

            // GuardarImagen writes the canvas into fsImagen; only then is the stream stored as
            // Grafica_2.
            render.GuardarImagen();
            reporteModel.Grafica_2 = fsImagen;
        }
        /// <summary>
        /// Uses the same layout and legend as the retained-sum map, but state colors come from
        /// Recupera_ConfiguracionPrimaRetenida and the legend from GetEscalasPrimaRetenida under
        /// the heading Prima Retenida, and the image goes to Grafica_3. The same rules hold: each
        /// state key needs a matching entry and the scale list needs at least five items.
        /// </summary>
        private void GeneraGrafica_3(ref ReporteModel reporteModel)
        {
            System.IO.Stream fsImagen = new System.IO.MemoryStream();
            ShapeReader shapeFile = new ShapeReader(resultadosUbicaciones);
            shapeFile.LoadBaseShapes();


            ShapeObjects mapa = shapeFile.GetInformacionBaseEstados();
            RenderImage render = new RenderImage(ref fsImagen);
            render.CreateBaseImage(reporteModel.Width_Grafica, reporteModel.Heigth_Grafica, 50, 50);
            List<Configuracion_Estado> configuracion_Estados = reporteModel.Recupera_ConfiguracionPrimaRetenida(reporteModel.sumasAsegurables.SumasAsegurables);
            for (int i = 0; i < mapa.drawObjects.Count; i++)
            {
                mapa.drawObjects[i].Build(reporteModel.Width_Grafica, reporteModel.Heigth_Grafica, mapa.boundary);

                foreach (PointF[] pointF in mapa.drawObjects[i].Poligonos)
                {
                    string keyt_estado = mapa.drawObjects[i].IFeature.DataRow[0].ToString();
                    var estado = configuracion_Estados.FirstOrDefault(x => x.CVE_ENT == keyt_estado);
                    Brush brushA = new SolidBrush(Color.FromArgb(estado.Color[0], estado.Color[1], estado.Color[2]));
                    render.FillPolygon(pointF, brushA);
                    render.DrawPolygon(pointF, new Pen(Color.Black, .5f));
                }
            }
            render.DrawText("Golfo \n de México", ShapeObjects.FixCoordinate(mapa.boundary, new Boundary(reporteModel.Width_Grafica, reporteModel.Heigth_Grafica), new Coordinate(-94.30, 22.06000)), new Font("Arial", 12, FontStyle.Bold), null);
            render.DrawText("Oceano Pacífico", ShapeObjects.FixCoordinate(mapa.boundary, new Boundary(reporteModel.Width_Grafica, reporteModel.Heigth_Grafica), new Coordinate(-107.86, 17.68)), new Font("Arial", 12, FontStyle.Bold), null);
            for (int i = 0; i < mapa.drawObjects.Count; i++)
                render.DrawText(DataBuild.Corrige_Estado(mapa.drawObjects[i].IFeature.DataRow[1].ToString()), mapa.drawObjects[i].Centroid, new Font("Arial", 10, FontStyle.Bold), null);


            //Info

            float width_percent = reporteModel.Width_Grafica / 100;
            float height_percent = reporteModel.Width_Grafica / 100;

            PointF[] box_area = new PointF[4];
            box_area[0] = new PointF(reporteModel.Width_Grafica - width_percent * 3, height_percent * 5);
            box_area[1] = new PointF(reporteModel.Width_Grafica - width_percent * 30, height_percent * 5);
            box_area[2] = new PointF(reporteModel.Width_Grafica - width_percent * 30, height_percent * 25);
            box_area[3] = new PointF(reporteModel.Width_Grafica - width_percent * 3, height_percent * 25);
            render.DrawPolygon(box_area, new Pen(Color.Black, 1f));
            render.DrawText(reporteModel.Nombre_Empresa, new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 6), new Font("Arial", 14, FontStyle.Bold), null);
            render.DrawText(reporteModel.Nombre_Cartera, new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 9), new Font("Arial", 12, FontStyle.Bold), null);

            var escalas = reporteModel.GetEscalasPrimaRetenida(reporteModel.sumasAsegurables.SumasAsegurables);
            render.DrawText("Prima Retenida", new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 12), new Font("Arial", 11), null);
            box_area = new PointF[4];
            box_area[0] = new PointF(reporteModel.Width_Grafica - width_percent * 27, height_percent * 16);
            box_area[1] = new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 16);
            box_area[2] = new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 14.5f);
            box_area[3] = new PointF(reporteModel.Width_Grafica - width_percent * 27, height_percent * 14.5f);
            render.DrawText(escalas[0].Leyenda, new PointF(reporteModel.Width_Grafica - width_percent * 26.7f, height_percent * 14.5f), new Font("Arial", 11), null);
            render.FillPolygon(box_area, new SolidBrush(Color.FromArgb(escalas[0].Color[0], escalas[0].Color[1], escalas[0].Color[2])));
            render.DrawPolygon(box_area, new Pen(Color.Black, .5f));


            box_area = new PointF[4];
            box_area[0] = new PointF(reporteModel.Width_Grafica - width_percent * 27, height_percent * 18);
            box_area[1] = new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 18);
            box_area[2] = new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 16.5f);
            box_area[3] = new PointF(reporteModel.Width_Grafica - width_percent * 27, height_percent * 16.5f);
            render.DrawText(escalas[1].Leyenda, new PointF(reporteModel.Width_Grafica - width_percent * 26.7f, height_percent * 16.5f), new Font("Arial", 11), null);
            render.FillPolygon(box_area, new SolidBrush(Color.FromArgb(escalas[1].Color[0], escalas[1].Color[1], escalas[1].Color[2])));
            render.DrawPolygon(box_area, new Pen(Color.Black, .5f));


            box_area = new PointF[4];
            box_area[0] = new PointF(reporteModel.Width_Grafica - width_percent * 27, height_percent * 20);
            box_area[1] = new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 20);
            box_area[2] = new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 18.5f);
            box_area[3] = new PointF(reporteModel.Width_Grafica - width_percent * 27, height_percent * 18.5f);
            render.DrawText(escalas[2].Leyenda, new PointF(reporteModel.Width_Grafica - width_percent * 26.7f, height_percent * 18.5f), new Font("Arial", 11), null);
            render.FillPolygon(box_area, new SolidBrush(Color.FromArgb(escalas[2].Color[0], escalas[2].Color[1], escalas[2].Color[2])));
            render.DrawPolygon(box_area, new Pen(Color.Black, .5f));

            box_area = new PointF[4];
            box_area[0] = new PointF(reporteModel.Width_Grafica - width_percent * 27, height_percent * 22);
            box_area[1] = new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 22);
            box_area[2] = new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 20.5f);
            box_area[3] = new PointF(reporteModel.Width_Grafica - width_percent * 27, height_percent * 20.5f);
            render.DrawText(escalas[3].Leyenda, new PointF(reporteModel.Width_Grafica - width_percent * 26.7f, height_percent * 20.5f), new Font("Arial", 11), null);
            render.FillPolygon(box_area, new SolidBrush(Color.FromArgb(escalas[3].Color[0], escalas[3].Color[1], escalas[3].Color[2])));
            render.DrawPolygon(box_area, new Pen(Color.Black, .5f));


            box_area = new PointF[4];
            box_area[0] = new PointF(reporteModel.Width_Grafica - width_percent * 27, height_percent * 24);
            box_area[1] = new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 24);
            box_area[2] = new PointF(reporteModel.Width_Grafica - width_percent * 29, height_percent * 22.5f);
            box_area[3] = new PointF(reporteModel.Width_Grafica - width_percent * 27, height_percent * 22.5f);
            render.DrawText(escalas[4].Leyenda, new PointF(reporteModel.Width_Grafica - width_percent * 26.7f, height_percent * 22.5f), new Font("Arial", 11), null);
            render.FillPolygon(box_area, new SolidBrush(Color.FromArgb(escalas[4].Color[0], escalas[4].Color[1], escalas[4].Color[2])));
            render.DrawPolygon(box_area, new Pen(Color.Black, .5f));

            render.GuardarImagen();
            reporteModel.Grafica_3 = fsImagen;
        }
        /// <summary>
        /// Builds the PML charts from the model and its currency suffix; the three chart calls run
        /// in this order, and nothing is assigned on the model in this method.
        /// </summary>
        private void GeneraGraficaPML(ref ReporteModel reporteModel)
        {
            GraficaPML graficaPML = new GraficaPML(reporteModel, reporteModel.MonedaSuffix);
            graficaPML.Grafica();
            graficaPML.Grafica_Porcentaje();
            graficaPML.Grafica_PerdadidaCatastrofica();
        }
        /// <summary>
        /// Runs every chart step before building the content object, so the model already carries
        /// all images when PDFContent is created from it. Any Ramo other than SISMO gets the HIDRO
        /// static text. The logo is read from Files_Base under the application base directory, and
        /// file_output is passed to ReportPDF as given, possibly null.
        /// </summary>
        public byte[] GeneraDocumento(ref ReporteModel reporteModel, string file_output= null)
        {       

            GeneraGrafica_1(ref reporteModel);
            GeneraGrafica_2(ref reporteModel);
            GeneraGrafica_3(ref reporteModel);
            GeneraGraficaPML(ref reporteModel);
            string Ruta_Logo = Path.Combine(AppDomain.CurrentDomain.BaseDirectory , "Files_Base", "logo_weltezo.png");
            PDFContent report = null;

            if (reporteModel.Ramo == RAMO.SISMO)
                report=(new PDFContent(new StaticText_SISMO_ES(), reporteModel));
            else
                report = (new PDFContent(new StaticText_HIDRO_ES(), reporteModel));

            // Page margins are the four fixed values shown; GenerateReporte lays out the content,
            // and PDF returns the finished document as a byte array.
            var report_pdf=new ReportPDF(logger, Ruta_Logo, file_output, new PDFConfig() { Margenes = new int[] { 75,75,95,50} },false);
            report_pdf.GenerateReporte(report);
            return report_pdf.PDF();
        }
    }
}
