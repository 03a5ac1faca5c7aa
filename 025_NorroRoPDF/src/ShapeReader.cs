/*
 * Opens shapefiles through DotSpatial and turns them into map data: ShapeObjects for the states
 * layer or the results layer, or circles drawn straight onto a RenderImage at each property
 * location. Each FeatureSet field stays null until its Load method runs, so LoadShapes,
 * LoadShapesEscenario or LoadBaseShapes must come before any Get or Draw method that reads that
 * layer. Drawing maps geographic coordinates to pixels with ShapeObjects.FixCoordinate, scaling a
 * layer's extent onto the RenderImage's Width and Heigth, which CreateBaseImage sets.
 */
using DotSpatial.Data;
using NorroRo.Common;
using NorroRo.Common.Interfaces;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;

namespace NorroRo.PDF
{
    public class ShapeReader
    {
        /// <summary>
        /// Set only by the two-path constructor; the other constructors leave both paths null, so
        /// LoadShapes then opens nothing.
        /// </summary>
        readonly string pathShapeAG;
        readonly string pathShapeResultados;
        /// <summary>
        /// Source of property latitudes and longitudes for DrawInformacionResultados; only the
        /// single-argument constructor sets it.
        /// </summary>
        readonly IResultadosUbicacionesHelper resultadosUbicaciones;
        IFeatureSet ShapeAG = null;
        IFeatureSet ShapeResultados = null;

        IFeatureSet ShapeAGEscenario = null;
        IFeatureSet ShapeResultadosEscenario = null;
        IFeatureSet ShapeMexicoEstados = null;

        public ShapeReader()
        {
        }

        public ShapeReader(IResultadosUbicacionesHelper resultadosUbicaciones)
        {
            this.resultadosUbicaciones = resultadosUbicaciones;
        }

        public ShapeReader(string PathShapeAG = null, string PathShapeResultados = null)
        {
            pathShapeAG = PathShapeAG;
            pathShapeResultados = PathShapeResultados;
        }
        /// <summary>
        /// A null path leaves its FeatureSet null instead of failing here; the later Get or Draw
        /// call that reads that layer fails instead.
        /// </summary>
        public void LoadShapes()
        {
            if (pathShapeAG != null)
                ShapeAG = FeatureSet.OpenFile(pathShapeAG);

            if (pathShapeResultados != null)
                ShapeResultados = FeatureSet.OpenFile(pathShapeResultados);
        }
        public void LoadShapesEscenario(string pathShapeAGEscenario = null, string pathShapeResultadosEscenario = null)
        {
            if (pathShapeAGEscenario != null)
                ShapeAGEscenario = FeatureSet.OpenFile(pathShapeAGEscenario);
            if (pathShapeResultadosEscenario != null)
                ShapeResultadosEscenario = FeatureSet.OpenFile(pathShapeResultadosEscenario);
        }
        public void LoadBaseShapes()
        {
            // The states shapefile is read from Shapes_Base under the application base directory;
            // it must ship with the application.
            ShapeMexicoEstados = FeatureSet.OpenFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Shapes_Base", "Mexico_Estados.shp"));
        }
        /// <summary>
        /// Needs ShapeResultados loaded. Returns one DrawObject per feature with only IFeature set;
        /// Poligonos and Centroid stay empty until the caller runs DrawObject.Build, which can take
        /// the returned boundary so every feature shares one scale.
        /// </summary>
        public ShapeObjects GetInformacionResultados()
        {
            List<DrawObject> drawObjects = new List<DrawObject>();

            Boundary boundary = new Boundary()
            {
                MinX = ShapeResultados.Extent.MinX,
                MinY = ShapeResultados.Extent.MinY,
                MaxX = ShapeResultados.Extent.MaxX,
                MaxY = ShapeResultados.Extent.MaxY,
            };

            for (int i = 0; i < ShapeResultados.Features.Count; i++)
            {
                DrawObject drawObject = new DrawObject();
                drawObject.IFeature = (ShapeResultados.Features)[i];
                drawObjects.Add(drawObject);
            }

            return new ShapeObjects()
            {
                name = "Shape de ubicaciones del inmueble",
                drawObjects = drawObjects,
                boundary = boundary
            };
        }
        /// <summary>
        /// Needs LoadBaseShapes, the helper constructor and a RenderImage that has already run
        /// CreateBaseImage. Locations are scaled against the states extent, so points line up with
        /// a map built from GetInformacionBaseEstados. Any exception is written to the console and
        /// gives false.
        /// </summary>
        public bool DrawInformacionResultados(RenderImage generateImages)
        {
            try
            {
                List<DrawObject> drawObjects = new List<DrawObject>();

                Boundary boundary = new Boundary()
                {
                    MinX = ShapeMexicoEstados.Extent.MinX,
                    MinY = ShapeMexicoEstados.Extent.MinY,
                    MaxX = ShapeMexicoEstados.Extent.MaxX,
                    MaxY = ShapeMexicoEstados.Extent.MaxY,
                };
                System.Drawing.Brush brush1 = new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(20, 173, 234));
                // The margins added by CreateBaseImage lie outside this range, so points fall
                // within the first Width by Heigth pixels.
                Boundary imgBoundary = new Boundary(generateImages.Width, generateImages.Heigth);
                foreach (CoordinateResult cr in resultadosUbicaciones.GetResultsUbications())
                {
                    // Longitude goes in as X and latitude as Y. Example: with an extent of X -118
                    // to -86 and Y 14 to 33 and a 640 by 380 image, (-102, 23.5) maps to x 16*20 =
                    // 320 and y 9.5*20 = 190, because FixCoordinate measures Y down from MaxY.
                    GeoAPI.Geometries.Coordinate coordInmueble = new GeoAPI.Geometries.Coordinate(cr.Longitud, cr.Latitud);
                    PointF epicentro = ShapeObjects.FixCoordinate(boundary, imgBoundary, coordInmueble);
                    // The outline is drawn first and the fill after it, so the fill covers the
                    // inner edge of the black stroke.
                    generateImages.DrawCircle(epicentro, 7, new System.Drawing.Pen(Color.Black, 2));
                    generateImages.FillCircle(epicentro, 7, brush1);
                }

                return true;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                Console.WriteLine(ex.StackTrace);
                return false;
            }
        }
        /// <summary>
        /// Draws the same way as DrawInformacionResultados, but over the scenario results layer
        /// from LoadShapesEscenario and with 4-pixel markers. Without boundary_Custom the scale is
        /// that layer's own extent, so points spread over the whole image; another boundary places
        /// them on a map drawn at that scale.
        /// </summary>
        public bool DrawInformacionResultadosZoom(RenderImage generateImages, Boundary boundary_Custom = null)
        {
            try
            {
                Boundary boundary = null;
                List<DrawObject> drawObjects = new List<DrawObject>();
                if (boundary_Custom == null)
                {
                    boundary = new Boundary()
                    {
                        MinX = ShapeResultadosEscenario.Extent.MinX,
                        MinY = ShapeResultadosEscenario.Extent.MinY,
                        MaxX = ShapeResultadosEscenario.Extent.MaxX,
                        MaxY = ShapeResultadosEscenario.Extent.MaxY,
                    };
                }
                else
                {
                    boundary = boundary_Custom;
                }
                System.Drawing.Brush brush1 = new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(20, 173, 234));

                Boundary imgBoundary = new Boundary(generateImages.Width, generateImages.Heigth);

                for (int i = 0; i < ShapeResultadosEscenario.ShapeIndices.Count; i++)
                {

                    // Each shape is marked at the center of its bounding extent, not at a true
                    // centroid.
                    GeoAPI.Geometries.Coordinate coordInmueble = ShapeResultadosEscenario.ShapeIndices[i].Extent.Center;
                    PointF epicentro = ShapeObjects.FixCoordinate(boundary, imgBoundary, coordInmueble);
                    generateImages.DrawCircle(epicentro, 4, new System.Drawing.Pen(System.Drawing.Color.Black, 2));
                    generateImages.FillCircle(epicentro, 4, brush1);
                }

                return true;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                Console.WriteLine(ex.StackTrace);
                return false;
            }
        }
        /// <summary>
        /// Needs LoadBaseShapes; builds the states layer the same way GetInformacionResultados
        /// builds the results layer.
        /// </summary>
        public ShapeObjects GetInformacionBaseEstados()
        {
            List<DrawObject> drawObjects = new List<DrawObject>();

            Boundary boundary = new Boundary()
            {
                MinX = ShapeMexicoEstados.Extent.MinX,
                MinY = ShapeMexicoEstados.Extent.MinY,
                MaxX = ShapeMexicoEstados.Extent.MaxX,
                MaxY = ShapeMexicoEstados.Extent.MaxY,
            };

            for (int i = 0; i < ShapeMexicoEstados.Features.Count; i++)
            {
                DrawObject drawObject = new DrawObject();
                drawObject.IFeature = (ShapeMexicoEstados.Features)[i];
                drawObjects.Add(drawObject);
            }

            return new ShapeObjects()
            {
                name = "Shape de estados de la republica mexicana",
                drawObjects = drawObjects,
                boundary = boundary
            };
        }



    }
}
