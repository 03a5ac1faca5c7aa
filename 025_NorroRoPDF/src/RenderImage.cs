using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Drawing.Text;
using System.IO;

namespace NorroRo.PDF
{


    /// <summary>
    /// Off-screen drawing canvas saved as PNG to a file path or a stream chosen by the constructor;
    /// CreateBaseImage must be called before any drawing.
    /// </summary>
    public class RenderImage
    {
        readonly string pathImageOutput;
        Stream streamImageOutput;
        readonly Color backColor = Color.White;
        readonly Color textColor = Color.Black;
        readonly Font defaultFont = new Font("Arial", 12);

        Image image = null;
        Graphics drawing = null;
        /// <summary>
        /// Width and Heigth are the drawable area without margins; FixCoordinate scales map
        /// coordinates to these, not to the bitmap size.
        /// </summary>
        public int Width = 0;
        public int Heigth = 0;
        TIPO_IMAGEN tipo_imagen = TIPO_IMAGEN.NO_DEFINIDO;

        public RenderImage(string PathImageOutput)
        {
            pathImageOutput = PathImageOutput;
            tipo_imagen = TIPO_IMAGEN.FILE;
        }

        /// <summary>
        /// Keeps the caller's stream; GuardarImagen writes the PNG into it and does not close it.
        /// </summary>
        public RenderImage(ref Stream streamImageOutput)
        {
            this.streamImageOutput = streamImageOutput;
            tipo_imagen = TIPO_IMAGEN.STREAM;
        }

        /// <summary>
        /// Makes a PNG just big enough for the text; sizes are truncated to int, so a fractional
        /// measured edge may be clipped. Saves only to the file path.
        /// </summary>
        public void TestCreateBaseImage(string text, Font font, Color textColor, Color backColor)
        {
            //first, create a dummy bitmap just to get a graphics object
            Image img = new Bitmap(1, 1);
            Graphics drawing = Graphics.FromImage(img);

            //measure the string to see how big the image needs to be
            SizeF textSize = drawing.MeasureString(text, font);

            //free up the dummy image and old graphics object
            img.Dispose();
            drawing.Dispose();
            //create a new image of the right size
            img = new Bitmap((int)textSize.Width, (int)textSize.Height);

            drawing = Graphics.FromImage(img);

            //paint the background
            drawing.Clear(backColor);

            //create a brush for the text
            Brush textBrush = new SolidBrush(textColor);

            drawing.TextRenderingHint = TextRenderingHint.AntiAlias;
            drawing.SmoothingMode = SmoothingMode.HighQuality;
            drawing.CompositingQuality = CompositingQuality.HighQuality;
            
            drawing.DrawString(text, font, textBrush, 0, 0);

            drawing.Save();

            textBrush.Dispose();
            drawing.Dispose();

            img.Save(pathImageOutput, ImageFormat.Png);



        }
        /// <summary>
        /// Turns the later drawing around the image center; only calls after this are rotated, so
        /// call it before drawing the shapes.
        /// </summary>
        public void RotateImage(float degrees)
        {
            drawing.TranslateTransform(-image.Width / 2f, -image.Height / 2f, MatrixOrder.Append);
            drawing.RotateTransform(degrees, MatrixOrder.Append);
            drawing.TranslateTransform(image.Width / 2f, image.Height / 2f, MatrixOrder.Append);
        }
        /// <summary>
        /// The bitmap is larger than the drawable area by the margins, e.g. 800x600 with default
        /// margins gives 850x650, leaving room for outlines past the edge.
        /// </summary>
        public void CreateBaseImage(int Width,int Heigth,int margin_width = 50, int margin_heigth = 50)
        {
            this.Width = Width;
            this.Heigth = Heigth;

            image = new Bitmap(Width + margin_width, Heigth + margin_heigth);
            drawing = Graphics.FromImage(image);

            //paint the background
            drawing.Clear(backColor);
        }
        /// <summary>
        /// Draws the image centered on the point, e.g. a 40x40 image at (100,100) starts at
        /// (80,80).
        /// </summary>
        public void MixImages(Bitmap new_image, PointF epicentro)
        {
            int x = (int)epicentro.X - new_image.Width / 2;
            int y = (int)epicentro.Y - new_image.Height / 2;
            drawing.DrawImage(new_image,x,y);        
        }
        /// <summary>
        /// Dibuja Círculos
        /// </summary>
        /// <param name="point">Un punto en formato <see cref="PointF"/></param>
        /// <param name="radio">Diámetro del círculo</param>
        /// <param name="customPen">Un pincel por defecto o se puede definir uno a libre elección</param>
        public void DrawCircle(PointF point,int radio, Pen customPen = null)
        {
            if (customPen == null)
                customPen = new Pen(textColor, 2.0F);

            Point circlePoint = new Point((int)point.X - radio / 2,
                      (int)point.Y - radio / 2);

            RectangleF rect = new RectangleF(circlePoint, new SizeF(radio, radio));

            drawing.DrawEllipse(customPen, rect);
        }
        /// <summary>
        /// Dibuja un círculo sobrescribiendo en color suplido
        /// </summary>
        /// <param name="point">punto en formato <see cref="PointF"/></param>
        /// <param name="radio">Diámetro del círculo</param>
        /// <param name="customBrush">Un pincel por defecto o se puede definir uno a libre elección</param>
        public void FillCircle(PointF point, int radio, Brush customBrush = null)
        {
            if (customBrush == null)
                customBrush = Brushes.Black;

            Point circlePoint = new Point((int)point.X - radio / 2,
                      (int)point.Y - radio / 2);

            RectangleF rect = new RectangleF(circlePoint, new SizeF(radio, radio));

            drawing.FillEllipse(customBrush, rect);
        }
        public void DrawPolygon(PointF[] points, Pen customPen = null)
        {
            if (customPen == null)
                customPen = new Pen(textColor, 2.0F);

            drawing.DrawPolygon(customPen, points);

        }
        /// <summary>
        /// Dibuja un rectángulo
        /// </summary>
        /// <param name="rectangle">Objeto de tipo <see cref="Rectangle"/> que contiene las posiciones x,y y los tamaños</param>
        /// <param name="brush">Define el color en el cual se pintará el interior del reactángulo</param>
        /// <param name="customPen">Un poincel que, por defecto es negro, el cual dibujará los bordes</param>
        public void DrawRectangle(Rectangle rectangle, Brush brush, Pen customPen = null)
        {
            if (customPen == null)
                customPen = new Pen(textColor, 2.0F);

            drawing.DrawRectangle(customPen, rectangle);
            drawing.FillRectangle(brush, rectangle);
           
        }
        public void FillPolygon(PointF[] points, Brush customBrush = null)
        {
            if (customBrush == null)
                customBrush = Brushes.Black;

            drawing.FillPolygon(customBrush, points);

        }
        public void DrawText(string Text,PointF point, Font font = null, Brush brush = null)
        {
            if (font == null)
                font = defaultFont;
            if (brush == null)
                brush = new SolidBrush(textColor);

            drawing.DrawString(Text, font, brush, point);
        }
        public void DrawText(string Text, Rectangle rectangle, Font font = null, Brush brush = null)
        {
            if (font == null)
                font = defaultFont;
            if (brush == null)
                brush = new SolidBrush(textColor);

            drawing.DrawString(Text, font, brush, rectangle);
        }

        /// <summary>
        /// Writes the PNG and disposes the image and graphics, so the object cannot be drawn on
        /// afterwards; with no output type set it disposes and throws.
        /// </summary>
        public void GuardarImagen()
        {
            // These quality settings apply only to drawing after this point, not to what is
            // already drawn.
            drawing.TextRenderingHint = TextRenderingHint.AntiAlias;
            drawing.SmoothingMode = SmoothingMode.HighQuality;
            drawing.CompositingQuality = CompositingQuality.HighQuality;
            drawing.PixelOffsetMode = PixelOffsetMode.HighQuality;

            drawing.Save();

            switch (tipo_imagen)
            {
                case TIPO_IMAGEN.NO_DEFINIDO:
                    image.Dispose();
                    drawing.Dispose();
                    throw new Exception("No se ha definido un tipo de imagen, por lo cual no se guardará");
                case TIPO_IMAGEN.FILE:
                    image.Save(pathImageOutput, ImageFormat.Png);
                    break;
                case TIPO_IMAGEN.STREAM:
                    image.Save(streamImageOutput, ImageFormat.Png);
                    break;
            }
            image.Dispose();
            drawing.Dispose();
        }

        /// <summary>
        /// Crops a 1/zoomFactor window starting at the point and stretches it back to full size,
        /// e.g. zoom 2 on 850x650 crops 425x325. zoomFactor 0 throws DivideByZeroException.
        /// </summary>
        internal void Resize(int zoomFactor, PointF epicentro)
        {

            drawing.TextRenderingHint = TextRenderingHint.AntiAlias;
            drawing.SmoothingMode = SmoothingMode.HighQuality;
            drawing.CompositingQuality = CompositingQuality.HighQuality;
            drawing.PixelOffsetMode = PixelOffsetMode.HighQuality;

            // Graphics is disposed before cropping and rebuilt on the new bitmap at the end; any
            // rotation set earlier is lost.
            drawing.Save();
            drawing.Dispose();

            int x = (int)epicentro.X;
            int y = (int)epicentro.Y;
            //Puntos maximos de iamgen
            int xMax = image.Width;
            int yMax = image.Height;
            //generación de nuevas medidas de la imagen
            int width = image.Width / zoomFactor;
            int heigth = image.Height / zoomFactor;
            /* normalizar medidas y orillas
             extremo en el eje x*/
            if (x + width > image.Width)
            {
                int overflowWidth = (x + width) - image.Width;
                x -= overflowWidth;
            }
            int margen = 0;
            //evitar desplazamiento del punto hacia las orillas
            if ((x + width) - image.Width > 500)//valor para evitar variaciones grandes en las orillas
            {
                margen = width / 2;//margen de la mitad del ancho
                if (x - margen > 0)//validar que la posición seá mayor a 0 para no estar en la orilla 
                    x -= margen;
                else x = 0;
            }
            //extremo en el eje y
            if (y + heigth > image.Height)
            {
                int overflowHeigth = (y + heigth) - image.Height;
                y -= overflowHeigth;
            }
            //evitar desplazamiento del punto hacia las orillas
            if ((y + heigth) - image.Height > 500)//valor para evitar variaciones grandes en las orillas
            {
                margen = heigth / 2;//margen de la mitad de la altura
                if (y - margen > 0)//validar que la posición seá mayor a 0 para no estar en la orilla
                    y -= margen;
                else y = 0;
            }

            //REgenerar imagen recortando y escalar a tamaño original de imagen
            var section = new Rectangle(x, y, width, heigth);
            var format = image.PixelFormat;
            var bmp = new Bitmap(image);
            Bitmap bmp2 = bmp.Clone(section, format);
            // Rescales to the original pixel size, so later drawing uses the same canvas size at
            // the zoomed scale.
            bmp2 = new Bitmap(bmp2, new Size(xMax, yMax));
            image.Dispose();
            image = bmp2;
            drawing = Graphics.FromImage(image);

        }
    }
}
