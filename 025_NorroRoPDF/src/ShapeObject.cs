using DotSpatial.Data;
using NetTopologySuite.Geometries;
using System;
using System.Collections.Generic;
using System.Drawing;


namespace NorroRo.PDF
{
    public class ShapeObjects
    {
        /// <summary>
        /// Nombre de la capa de información del mapa
        /// </summary>
        public string name { get; set; }
        /// <summary>
        /// Objetos a los cuales se les obtendrán las coordenadas
        /// </summary>
        public List<DrawObject> drawObjects { get; set; }
        /// <summary>
        /// Extremos de un mapa
        /// </summary>
        public Boundary boundary { get; set; }
        /// <summary>
        /// Metodo que se encarga de normalizar las coordenadas a las coordenadas de la imagen
        /// </summary>
        /// <param name="origin">Extremos del mapa</param>
        /// <param name="destiny">Extremos de la imagen</param>
        /// <param name="coordinate">Coordenada a normalizar</param>
        /// <returns></returns>
        public static PointF FixCoordinate(Boundary origin, Boundary destiny, Coordinate coordinate)
        {
            double DistanceYOrigen = Math.Abs(origin.MaxY - origin.MinY);
            double DistanceXOrigen = Math.Abs(origin.MaxX - origin.MinX);

            double relationYDestiny = destiny.MaxY / DistanceYOrigen;
            double relationXDestiny = destiny.MaxX / DistanceXOrigen;

            var DistCoordinateMaxY = Math.Abs(coordinate.Y - origin.MaxY);
            var DistCoordinateMinX = Math.Abs(coordinate.X - origin.MinX);

            float y = (float)(DistCoordinateMaxY * relationYDestiny);
            float x = (float)(DistCoordinateMinX * relationXDestiny);

            PointF point = new PointF(x, y);
            return point;
        }
    }
    public class DrawObject
    {
        /// <summary>
        /// Pincel <see cref="Pen"/> con el que se dibuja el objeto
        /// </summary>
        public Pen pen { get; set; }
        /// <summary>
        /// Feature del Shape
        /// </summary>
        public IFeature IFeature { get; internal set; }
        /// <summary>
        /// Lista de arreglo de puntos de polígonos <see cref="PointF"/>, los cuales ya tienen coordenadas normalizadas
        /// </summary>
        public List<PointF[]> Poligonos { get; set; }
        /// <summary>
        /// Puntos centrales de la coordenada
        /// </summary>
        public PointF Centroid { get; set; }
        /// <summary>
        /// Fills Poligonos and Centroid in pixels; with a null boundary each feature is scaled to
        /// its own extent, so features do not line up with each other.
        /// </summary>
        public void Build(int Width, int Heigth, Boundary boundary)
        {
            Boundary customBoundary = new Boundary()
            {
                MaxX = Width,
                MaxY = Heigth
            };

            Boundary shapeBoundary = null;
            if (boundary == null)
            {
                shapeBoundary = new Boundary()
                {
                    MinY = IFeature.Geometry.Envelope.EnvelopeInternal.Minimum.Y,
                    MinX = IFeature.Geometry.Envelope.EnvelopeInternal.Minimum.X,
                    MaxY = IFeature.Geometry.Envelope.EnvelopeInternal.Maximum.Y,
                    MaxX = IFeature.Geometry.Envelope.EnvelopeInternal.Maximum.X
                };
            }
            else
            {
                shapeBoundary = boundary;
            }

            
            Poligonos = new List<PointF[]>();
            
            
            //Recorremos cada parte (anillo) del Shape
            //Si es un Multipolígono, entonces vendrá más de una
            for (int i = 0; i < IFeature.ShapeIndex.Parts.Count; i++)
            {
                //Extraemos cada parte (poígono)
                PartRange part = IFeature.ShapeIndex.Parts[i];

                //Hacemos un nuevo arreglo de puntos
                var pointPoly = new PointF[part.NumVertices];

                int posCoordenada = 0;
                //Recorremos cada vertice del poligono
                foreach (Vertex poly in part)
                {
                    //Normal mente las coordenadas vienen alejadas de las coordenadas de la imagen, entonces hay que normalizarlas
                    //Solo neceistamos 2 valores como referencia el mínimo X y el máximo Y
                    var point = ShapeObjects.FixCoordinate(shapeBoundary, customBoundary, new Coordinate(poly.X, poly.Y));
                    //aqui obenemos cada poligono, vamos agregando cada vertice
                    pointPoly[posCoordenada++] = point;
                }
                Poligonos.Add(pointPoly);
            }

            // The cast fails to a null g if the geometry is not from NetTopologySuite, and the
            // centroid step then throws.
            var g = IFeature.Geometry as NetTopologySuite.Geometries.Geometry;
            var c = new NetTopologySuite.Algorithm.Centroid(g);
            Centroid = ShapeObjects.FixCoordinate(shapeBoundary, customBoundary, c.GetCentroid()); ;
        }


    }

    public class Boundary
    {
        public Boundary()
        {
        }
        /// <summary>
        /// Image-size boundary starting at 0,0, used as the destination in FixCoordinate.
        /// </summary>
        public Boundary(int Width, int Heigth)
        {
            MaxX = Width;
            MaxY = Heigth;
        }
        /// <summary>
        /// Coordenada máxima de X
        /// </summary>
        public double MaxX { get; set; }
        /// <summary>
        /// Coordenada máxima de Y
        /// </summary>
        public double MaxY { get; set; }
        /// <summary>
        /// Coordenada mínima de X
        /// </summary>
        public double MinX { get; set; }
        /// <summary>
        /// Coordenada mínima de Y
        /// </summary>
        public double MinY { get; set; }
    }

}
