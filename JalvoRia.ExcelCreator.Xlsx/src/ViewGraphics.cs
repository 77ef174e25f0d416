using System;
using System.IO;
using System.Drawing;
using System.Drawing.Drawing2D;
using IO = System.IO;
using System.Drawing.Imaging;
using ImageType = JalvoRia.PDF.Objects.ImageObject.ImageType;
using JalvoRia.PDF;
using JalvoRia.PDF.Objects;

namespace JalvoRia.ExcelCreator.Xlsx
{
    /// <summary>
    /// Allows drawing on a .Net Graphics object or a PDF graphics object like on a normal Graphics object.
    /// </summary>
    public class ViewGraphics
    {
        private Graphics viewGraphics;
        private PDF.Drawing.Graphics pdfGraphics;
        private int graphicsMode;
        private JalvoRia.PDF.Document document;
        private PDF.Objects.ImageObject.ImageType imageType;
        private bool disableTransParent;

        /// <summary>
        /// Creates a default empty ViewGraphics object
        /// </summary>
        public ViewGraphics()
        {
            // Mode 0 sends every call to the GDI+ Graphics, and that field is null here. Any
            // drawing or transform call made before Graphics is assigned therefore throws
            // NullReferenceException.
            this.graphicsMode = 0; // Drawing.GraphicsMode.Default
            this.viewGraphics = null;
            this.pdfGraphics = null;

            // default(ImageType) is the enum's zero member. PDF pictures are embedded in that
            // format until the ImageType property is set.
            this.imageType = default(ImageType);
        }

        /// <summary>
        /// Creates an instance of the ViewGraphics that draws on a standard Graphics object.
        /// </summary>
        /// <param name="g"></param>
        /// <param name="graphicsMode"></param>
        public ViewGraphics(Graphics g, int graphicsMode)
        {
            // No PDF graphics or document is kept here. If GraphicsMode is later set to a non-zero
            // value, PDF calls meet null fields unless PDFGraphics is assigned, and picture
            // drawing still has no document.
            this.graphicsMode = graphicsMode;
            this.viewGraphics = g;
            this.pdfGraphics = null;

            this.imageType = default(ImageType);
        }

        /// <summary>
        /// Creates an instance of the ViewGraphics that draws on either the PDF graphics or
        /// the standard Graphics object, depending on the graphics mode.
        /// </summary>
        /// <param name="g"></param>
        /// <param name="pg"></param>
        /// <param name="doc"></param>
        /// <param name="graphicsMode"></param>
        public ViewGraphics(Graphics g, PDF.Drawing.Graphics pg, PDF.Document doc, int graphicsMode)
        {
            // Both targets are stored, so switching GraphicsMode later redirects calls between
            // screen and PDF without building a new instance.
            this.graphicsMode = graphicsMode;
            this.viewGraphics = g;
            this.pdfGraphics = pg;
            this.document = doc;

            this.imageType = default(ImageType);
        }

        /// <summary>
        /// Gets or sets the graphics mode.
        /// </summary>
        public int GraphicsMode
        {
            get
            {
                return this.graphicsMode;
            }
            set
            {
                this.graphicsMode = value;
            }
        }

        /// <summary>
        /// Gets or sets the .Net Graphics object to draw on.
        /// </summary>
        public Graphics Graphics
        {
            get
            {
                return this.viewGraphics;
            }
            set
            {
                this.viewGraphics = value;
            }
        }

        /// <summary>
        /// Gets or sets the PDF graphics object to draw on.
        /// </summary>
        public PDF.Drawing.Graphics PDFGraphics
        {
            get
            {
                return this.pdfGraphics;
            }
            set
            {
                this.pdfGraphics = value;
            }
        }

        /// <summary>
        /// Sets the type of image to be embedded in the PDF graphics.
        /// </summary>
        public ImageType ImageType
        {
            // Write-only. The value is read only when a picture is placed in the PDF, where it
            // becomes the embed format.
            set
            {
                this.imageType = value;
            }
        }

        /// <summary>
        /// Gets or sets the transformation matrix.
        /// </summary>
        public Matrix Transform
        {
            get
            {
                // Mode 0 reads the GDI+ transform and any other value reads the PDF one, so in a
                // non-zero mode pdfGraphics must be set or this throws. A GDI+ Graphics returns a
                // copy of its matrix, so changing the returned Matrix has no effect on drawing
                // until it is assigned back through the setter.
                if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                    return this.viewGraphics.Transform;
                else
                    return this.pdfGraphics.Transform.TransformMatrix;
            }
            set
            {
                // The GDI+ path takes the matrix as given. The PDF path wraps it in the PDF
                // library's own Matrix type, so both targets are driven from one System.Drawing
                // matrix.
                if (this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                    this.viewGraphics.Transform = value;
                else
                    this.pdfGraphics.Transform = new JalvoRia.PDF.Drawing.Matrix(value);
            }
        }

        /// <summary>
        /// Fills a rectangle with the specified brush.
        /// </summary>
        /// <param name="brush">The brush to use.</param>
        /// <param name="rect">The rectangle to fill.</param>
        public void FillRectangle(Brush brush, System.Drawing.Rectangle rect)
        {
            // Like every drawing member, this goes to the GDI+ Graphics in mode 0 and to the PDF
            // graphics otherwise. The target chosen by the mode must be non-null.
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.FillRectangle(brush, rect);
            else
                this.pdfGraphics.FillRectangle (brush, rect);
        }

        /// <summary>
        /// Fills a rectangle with the specified brush.
        /// </summary>
        /// <param name="brush">The brush to use.</param>
        /// <param name="rect">The rectangle to fill.</param>
        public void FillRectangle(Brush brush, System.Drawing.RectangleF rect)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.FillRectangle(brush, rect);
            else
                this.pdfGraphics.FillRectangle (brush, rect);
        }

        /// <summary>
        /// Fills a rectangle with the specified brush.
        /// </summary>
        /// <param name="brush">The brush to use.</param>
        /// <param name="x">The top-left corner X position.</param>
        /// <param name="y">The top-left corner Y position.</param>
        /// <param name="width">The width of the rectangle.</param>
        /// <param name="height">The height of the rectangle.</param>
        public void FillRectangle(Brush brush, int x, int y, int width, int height)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.FillRectangle(brush, x, y, width, height);
            else
                this.pdfGraphics.FillRectangle (brush, x, y, width, height);
        }

        /// <summary>
        /// Fills a rectangle with the specified brush.
        /// </summary>
        /// <param name="brush">The brush to use.</param>
        /// <param name="x">The top-left corner X position.</param>
        /// <param name="y">The top-left corner Y position.</param>
        /// <param name="width">The width of the rectangle.</param>
        /// <param name="height">The height of the rectangle.</param>
        public void FillRectangle(Brush brush, float x, float y, float width, float height)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.FillRectangle(brush, x, y, width, height);
            else
                this.pdfGraphics.FillRectangle (brush, x, y, width, height);
        }

        /// <summary>
        /// Fills the interior of a polygon defined by an array of points specified
        /// as Point structures.
        /// </summary>
        /// <param name="brush">The brush to use.</param>
        /// <param name="pt">The points of the polygon to fill.</param>
        public void FillPolygon(Brush brush, System.Drawing.Point[] pt)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.FillPolygon(brush, pt);
            else
                this.pdfGraphics.FillPolygon(brush, pt);
        }

        /// <summary>
        /// Fills the interior of a polygon defined by an array of points specified
        /// as PointF structures.
        /// </summary>
        /// <param name="brush">The brush to use.</param>
        /// <param name="pt">The points of the polygon to fill.</param>
        public void FillPolygon(Brush brush, PointF[] pt)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.FillPolygon(brush, pt);
            else
                this.pdfGraphics.FillPolygon(brush, pt);
        }

        /// <summary>
        /// Fills the interior of a polygon defined by an array of points specified
        /// as Point structures using the specified fill mode.
        /// </summary>
        /// <param name="brush">The brush to use.</param>
        /// <param name="pt">The point of the polygon to fill.</param>
        /// <param name="fillMode">The fill style to use.</param>
        public void FillPolygon(Brush brush, System.Drawing.Point[] pt, FillMode fillMode)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.FillPolygon(brush, pt, fillMode);
            else
                this.pdfGraphics.FillPolygon(brush, pt, fillMode);
        }
        
        /// <summary>
        /// Fills the interior of a polygon defined by an array of points specified
        /// as PointF structures using the specified fill mode.
        /// </summary>
        /// <param name="brush">The brush to use.</param>
        /// <param name="pt">The points of the polygon to fill.</param>
        /// <param name="fillMode">The fill style to use.</param>
        public void FillPolygon(Brush brush, System.Drawing.PointF[] pt, System.Drawing.Drawing2D.FillMode fillMode)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.FillPolygon(brush, pt, fillMode);
            else
                this.pdfGraphics.FillPolygon(brush, pt, fillMode);
        }
        
        /// <summary>
        /// Draws a line connecting the two points specified by the coordinates
        /// of the two points using Pen.
        /// </summary>
        /// <param name="pen">Pen that determines the color,width,and style of the line.</param>
        /// <param name="pt1">Start point</param>
        /// <param name="pt2">End point</param>
        public void DrawLine(System.Drawing.Pen pen, System.Drawing.Point pt1, System.Drawing.Point pt2)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.DrawLine(pen, pt1, pt2);
            else
                this.pdfGraphics.DrawLine(pen, pt1, pt2);
        }
        
        /// <summary>
        /// Draws a line connecting the two points specified by the coordinates
        /// of the two points using Pen.
        /// </summary>
        /// <param name="pen">Pen that determines the color,width,and style of the line.</param> 
        /// <param name="pt1">Start point</param> 
        /// <param name="pt2">End point</param>
        public void DrawLine(System.Drawing.Pen pen, System.Drawing.PointF pt1, System.Drawing.PointF pt2)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.DrawLine(pen, pt1, pt2);
            else
                this.pdfGraphics.DrawLine(pen, pt1, pt2);
        }
        
        /// <summary>
        /// Draws a line connecting the two points specified by the coordinates
        /// of the two points using the specified pen.
        /// </summary>
        /// <param name="pen">Pen that determines the color,width,and style of the line.</param> 
        /// <param name="x">Start point X position</param> 
        /// <param name="y">Start point Y position</param> 
        /// <param name="width">End point X position</param> 
        /// <param name="height">End point Y position</param> 
        public void DrawLine(System.Drawing.Pen pen, int x, int y, int width, int height)
        {
            // Despite their names, width and height are the end coordinates. For example (10, 20,
            // 110, 20) draws a horizontal line 100 long.
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.DrawLine(pen, x, y, width, height);
            else
                this.pdfGraphics.DrawLine (pen, x, y, width, height);
        }

        /// <summary>
        /// Draws a line connecting the two points specified by the coordinates
        /// of the two points using the specified pen.
        /// </summary>
        /// <param name="pen">Pen that determines the color,width,and style of the line.</param> 
        /// <param name="x">Start point X position</param> 
        /// <param name="y">Start point Y position</param> 
        /// <param name="width">End point X position</param> 
        /// <param name="height">End point Y position</param> 
        public void DrawLine(System.Drawing.Pen pen, float x, float y, float width, float height)
        {
            // As in the integer overload, width and height give the end point, not a size.
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.DrawLine(pen, x, y, width, height);
            else
                this.pdfGraphics.DrawLine (pen, x, y, width, height);
        }
        
        /// <summary>
        /// Draws a rectangle using the specified pen.
        /// </summary>
        /// <param name="pen">Pen that determines the color,width,and style of the rectangle.</param> 
        /// <param name="rect">Rectangle to draw</param>
        public void DrawRectangle(System.Drawing.Pen pen, System.Drawing.Rectangle rect)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.DrawRectangle(pen, rect);
            else
                this.pdfGraphics.DrawRectangle(pen, rect);
        }
        
        /// <summary>
        /// Draws a rectangle using the specified pen.
        /// </summary>
        /// <param name="pen">Pen that determines the color, width, and style of the rectangle.</param> 
        /// <param name="x">Top-left corner X position</param> 
        /// <param name="y">Top-left corner Y position</param>
        /// <param name="width">Width of the rectangle.</param> 
        /// <param name="height">Height of the rectangle.</param>
        public void DrawRectangle(System.Drawing.Pen pen, int x, int y, int width, int height)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.DrawRectangle(pen, x, y, width, height);
            else
                this.pdfGraphics.DrawRectangle(pen, x, y, width, height);
        }
        
        /// <summary>
        /// Draws a rectangle using the specified pen.
        /// </summary>
        /// <param name="pen">Pen that determines the color, width, and style of the rectangle.</param> 
        /// <param name="x">Top-left corner X position</param> 
        /// <param name="y">Top-left corner Y position</param>
        /// <param name="width">Width of the rectangle.</param> 
        /// <param name="height">Height of the rectangle.</param>
        public void DrawRectangle(System.Drawing.Pen pen, float x, float y, float width, float height)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.DrawRectangle(pen, x, y, width, height);
            else
                this.pdfGraphics.DrawRectangle(pen, x, y, width, height);
        }
        
        /// <summary>
        /// Draws a polygon defined by an array of Points using the specified pen.
        /// </summary>
        /// <param name="pen">Pen that determines the color, width, and style of the polygon.</param> 
        /// <param name="pt">The points of the polygon to draw.</param>
        public void DrawPolygon(System.Drawing.Pen pen, System.Drawing.Point[] pt)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.DrawPolygon(pen, pt);
            else
                this.pdfGraphics.DrawPolygon(pen, pt);
        }
        
        /// <summary>
        /// Draws a polygon defined by an array of PointFs using the specified pen.
        /// </summary>
        /// <param name="pen">Pen that determines the color, width, and style of the polygon.</param> 
        /// <param name="pt">The points of the polygon to draw.</param>
        public void DrawPolygon(System.Drawing.Pen pen, System.Drawing.PointF[] pt)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.DrawPolygon(pen, pt);
            else
                this.pdfGraphics.DrawPolygon(pen, pt);
        }

        /// <summary>
        ///  Draws the specified text string at the specified location with the specified Brush and
        ///  Font objects.
        /// </summary>
        /// <param name="s">Text string to draw.</param>
        /// <param name="font">Font object that defines the text attributes of the string.</param>
        /// <param name="brush">Brush object that determines the color and texture of the drawn text</param>
        /// <param name="pt">Position of the text.</param>
        public void DrawString(string s, Font font, Brush brush, PointF pt)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.DrawString(s, font, brush, pt);
            else
                this.pdfGraphics.DrawString(s, font, brush, pt);
        }

        /// <summary>
        /// Draws the specified text string within the specified rectangle with the specified
        /// Brush and Font objects.
        /// </summary>
        /// <param name="s">Text string to draw.</param>
        /// <param name="font">Font object that defines the text attributes of the string.</param>
        /// <param name="brush">Brush object that determines the color and texture of the drawn text.</param>
        /// <param name="rect">Position and size of the text.</param>
        public void DrawString(string s, Font font, Brush brush, RectangleF rect)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.DrawString(s, font, brush, rect);
            else
                this.pdfGraphics.DrawString(s, font, brush, rect);
        }

        /// <summary>
        ///  Draws the specified text string at the specified location with the specified Brush and
        ///  Font objects using the formatting attributes of the stringFormat.
        /// </summary>
        /// <param name="s">Text string to draw.</param>
        /// <param name="font">Font object that defines the text attributes of the string.</param>
        /// <param name="brush">Brush object that determines the color and texture of the drawn text.</param>
        /// <param name="pt">Position of the text.</param>
        /// <param name="format">Format object that specifies formatting attributes, such as line spacing and alignment, that are applied to the drawn text.</param>
        public void DrawString(string s, Font font, Brush brush, PointF pt, StringFormat format)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.DrawString(s, font, brush, pt, format);
            else
                this.pdfGraphics.DrawString(s, font, brush, pt, format);
        }
        
        /// <summary>
        /// Draws the specified text string within the specified rectangle with the specified
        /// Brush and Font objects using the formatting attributes of the stringFormat.
        /// </summary>
        /// <param name="s">Text string to draw.</param>
        /// <param name="font">Font object that defines the text attributes of the string.</param>
        /// <param name="brush">Brush object that determines the color and texture of the drawn text.</param>
        /// <param name="rect">Position and size of the text.</param>
        /// <param name="format">Format object that specifies formatting attributes, such as line spacing
        /// and alignment, that are applied to the drawn text.</param>
        public void DrawString(string s, Font font, Brush brush, RectangleF rect, StringFormat format)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.DrawString(s, font, brush, rect, format);
            else
                this.pdfGraphics.DrawString(s, font, brush, rect, format);
        }
        
        /// <summary>
        ///  Draws the specified text string at the specified location with the specified Brush and
        ///  Font objects.
        /// </summary>
        /// <param name="s">Text string to draw.</param>
        /// <param name="font">Font object that defines the text attributes of the string.</param>
        /// <param name="brush">Brush object that determines the color and texture of the drawn text.</param>
        /// <param name="x">X-coordinate of the upper-left corner of the drawn text.</param>
        /// <param name="y">Y-coordinate of the upper-left corner of the drawn text.</param>
        public void DrawString(string s, Font font, Brush brush, float x, float y)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.DrawString(s, font, brush, x, y);
            else
                this.pdfGraphics.DrawString(s, font, brush, x, y);
        }
        
        /// <summary>
        ///  Draws the specified text string at the specified location with the specified Brush and
        ///  Font objects using the formatting attributes of the StringFormat.
        /// </summary>
        /// <param name="s">Text string to draw.</param>
        /// <param name="font">Font object that defines the text attributes of the string.</param>
        /// <param name="brush">Brush object that determines the color and texture of the drawn text.</param>
        /// <param name="x">X-coordinate of the upper-left corner of the drawn text.</param>
        /// <param name="y">Y-coordinate of the upper-left corner of the drawn text.</param>
        /// <param name="format">Format object that specifies formatting attributes, such as
        /// line spacing and alignment, that are applied to the drawn text string.</param>
        public void DrawString(string s, Font font, Brush brush, float x, float y, StringFormat format)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.DrawString(s, font, brush, x, y, format);
            else
                this.pdfGraphics.DrawString(s, font, brush, x, y, format);
        }
        
        /// <summary>
        ///  Draws the specified Image at the specified location with the specified Image object.
        /// </summary>
        /// <param name="imageData">Byte array containing the Image binary data.</param>
        /// <param name="iType">The type of binary data like System.Drawing.Bitmap.</param>
        /// <param name="x">X-coordinate of the upper-left corner of the drawn image.</param>
        /// <param name="y">Y-coordinate of the upper-left corner of the drawn image.</param>
        public void DrawImage (byte[ ] imageData, Type iType, int x, int y)
        {
            DrawImage(imageData, iType, new Point(x, y));
        }

        /// <summary>
        ///  Draws the specified Image at the specified location with the specified Image object.
        /// </summary>
        /// <param name="imageData">Byte array containing the Image binary data.</param>
        /// <param name="iType">The type of binary data.</param>
        /// <param name="rectangle">Boundary.</param>
        public void DrawImage (byte[ ] imageData, Type iType, Rectangle rectangle)
        {
            // Only the third constructor sets document, so the PDF branch needs that constructor
            // (or a non-null document) besides a non-zero mode. The GDI+ branch stretches the
            // picture to fill the rectangle.
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
            {
                // The image is read from the binary and drawn, and only then closed, because the
                // Image returned by ReadImage must stay usable while DrawImage runs. Closing first
                // would leave the draw call with a released image.
                ImageBinary ib = new ImageBinary(imageData, iType);
                viewGraphics.DrawImage(ib.ReadImage(), rectangle);
                ib.CloseImage();
            }
            else
            {
                ImageBinary ib = new ImageBinary(imageData, iType);
                // The resource lookup receives the disableTransParent flag, so whether
                // transparency is honoured is decided here. The embed format is then stamped on
                // the returned object before its TransparentImage flag is checked.
                PDF.Objects.ImageObject imageObject = document.Resources.GetImageObject(ib, this.disableTransParent);
                imageObject.EmbedFormat = this.imageType;
               
                // A transparent picture is registered again through AddImageResource, passing the
                // object just looked up, so the document holds the extra resource it needs before
                // the picture is placed on the page.
                if(imageObject.TransparentImage)
                {
                    ImageObject io = imageObject;
                    imageObject = document.Resources.AddImageResource(ib, io);
                }
                // The drawing call gets the ImageBinary rather than the image object, so the
                // resources prepared above are tied to the drawing through that binary.
                pdfGraphics.DrawImage(ib, rectangle);
            }
        }
        
        /// <summary>
        ///  Draws the specified Image at the specified location with the specified Image object.
        /// </summary>
        /// <param name="imageData">Byte array containing the Image binary data.</param>
        /// <param name="iType">The type of binary data.</param>
        /// <param name="point">The upper-left corner of the drawn image.</param>
        public void DrawImage (byte[ ] imageData, Type iType, Point point)
        {
            // Same flow as the rectangle overload, but the picture is drawn at its own size with
            // its upper-left corner at point, so nothing is stretched.
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
            {
                // ReadImage must come before DrawImage and CloseImage after it, for the same
                // reason as in the rectangle overload.
                ImageBinary ib = new ImageBinary(imageData, iType);
                viewGraphics.DrawImage(ib.ReadImage(), point);
                ib.CloseImage();
            }
            else
            {
                ImageBinary ib = new ImageBinary(imageData, iType);
                // In a non-zero mode both document and pdfGraphics must be non-null. The format
                // chosen through the ImageType property applies to every picture embedded from now
                // on, not only this one.
                PDF.Objects.ImageObject imageObject = document.Resources.GetImageObject(ib, this.disableTransParent);
                imageObject.EmbedFormat = this.imageType;
               
                // Transparent pictures get their extra resource added before the picture is
                // placed, matching the rectangle overload.
                if(imageObject.TransparentImage)
                {
                    ImageObject io = imageObject;
                    imageObject = document.Resources.AddImageResource(ib, io);
                }
                pdfGraphics.DrawImage(ib, point);
            }
        }

        /// <summary>
        /// Resizes an Emf binary to a Png binary and does not check that imageBinary is Emf.
        /// </summary>
        /// <param name="imageBinary">Binary of Emf.</param>
        /// <param name="width">The width of destinations.</param>
        /// <param name="height">The height of destinations.</param>
        /// <returns>Resized Emf binary as Png binary</returns>
        public static byte[ ] ResizeEmfToBmpBinary(byte[ ] imageBinary, int width, int height)
        {
            // GDI+ requires the stream behind a Bitmap to stay open for the Bitmap's whole life.
            // That is why ims is disposed only after image.
            MemoryStream ims = new MemoryStream(imageBinary);
            System.Drawing.Bitmap image = new System.Drawing.Bitmap(ims);
            // This overload scales the whole picture into a new bitmap of exactly width by height
            // pixels. For example, a 400 by 300 picture with width 100 and height 75 gives a 100
            // by 75 result. A width or height of zero or less makes the Bitmap constructor throw
            // ArgumentException.
            System.Drawing.Bitmap reducedImage = new System.Drawing.Bitmap(image, width, height);
            MemoryStream oms = new MemoryStream();
            // The output is PNG bytes whatever the method name says. Callers must treat the
            // returned array as PNG data.
            reducedImage.Save(oms, ImageFormat.Png);
            byte[ ] ret = oms.ToArray();
            // The release order is output stream, scaled bitmap, source bitmap, then input stream.
            // The input stream goes last because the source bitmap may still read from it until it
            // is disposed.
            oms.Close();
            oms.Dispose();
            reducedImage.Dispose();
            image.Dispose();
            ims.Close();
            ims.Dispose();
            return ret;

        }

        /// <summary>
        /// Gets the length of the string when drawn; returns 0 when not drawing on PDF graphics.
        /// </summary>
        /// <param name="text">The text.</param>
        /// <param name="font">The font.</param>
        public float GetTextSize(string text, Font font)
        {
            // In mode 0 nothing is measured and 0 comes back. A caller has to treat 0 as "no width
            // known", not as an empty string, or layout based on it collapses.
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
            {
                return 0;
            }
            else
            {
                // The width is measured by the PDF graphics with the given font, so it follows
                // that library's metrics, not GDI+ text measurement.
                return this.pdfGraphics.GetTextSize(text, font);
            }
        }
        
        /// <summary>
        ///  Sets the clipping region of this Graphics to the specified path.
        /// </summary>
        /// <param name="path"> System.Drawing.Drawing2D.GraphicsPath structure that represents the clipping region.</param>
        public void SetClip(System.Drawing.Drawing2D.GraphicsPath path)
        {
            // This replaces the whole current clip. The overloads that take a CombineMode merge
            // with it instead.
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.SetClip(path);
            else
                this.pdfGraphics.SetClip(path);
        }
        
        /// <summary>
        /// Sets the clipping region of this System.Drawing.Graphics to the rectangle specified
        /// by the specified System.Drawing.Rectangle structure.
        /// </summary>
        /// <param name="rect">Rectangle structure that specifies the rectangle.</param>
        public void SetClip(System.Drawing.Rectangle rect)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.SetClip(rect);
            else
                this.pdfGraphics.SetClip(rect);
        }
        
        /// <summary>
        /// Sets the clipping region of this System.Drawing.Graphics to the region specified
        /// by the specified System.Drawing.RectangleF structure.
        /// </summary>
        /// <param name="rect">RectangleF structure that specifies the rectangle.</param>
        public void SetClip(System.Drawing.RectangleF rect)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.SetClip(rect);
            else
                this.pdfGraphics.SetClip(rect);
        }
        
        /// <summary>
        /// Sets the clipping region of this System.Drawing.Graphics to the result of combining
        /// the specified System.Drawing.Region and the current clipping region.
        /// </summary>
        /// <param name="region">Region to combine.</param>
        /// <param name="combineMode">
        /// CombineMode that specifies how the region and current clipping
        /// region are combined.
        /// </param>
        public void SetClip(System.Drawing.Region region, System.Drawing.Drawing2D.CombineMode combineMode)
        {
            // The region is combined with the existing clip, for example Intersect narrows it and
            // Union widens it. Replace discards the old clip.
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.SetClip(region, combineMode);
            else
                this.pdfGraphics.SetClip(region, combineMode);
        }
        
        /// <summary>
        /// Sets the clipping path of this graphics to the result of the specified combining
        /// operation of the specified path and the current clipping path.
        /// </summary>
        /// <param name="path">GraphicsPath object to combine.</param> 
        /// <param name="combineMode">
        /// System.Drawing.Drawing2D.CombineMode enumeration that
        /// specifies the combining operation to use.
        /// </param>
        public void SetClip(System.Drawing.Drawing2D.GraphicsPath path, System.Drawing.Drawing2D.CombineMode combineMode)
        {
            // Repeated Intersect calls only ever narrow the clip. A clip set this way stays in
            // force for all later drawing until it is set again.
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.SetClip(path, combineMode);
            else
                this.pdfGraphics.SetClip(path, combineMode);
        }
        
        /// <summary>
        /// Sets the clipping region of this System.Drawing.Graphics to the region that results
        /// from combining the specified System.Drawing.Rectangle structure and the current
        /// clipping region using the specified System.Drawing.Drawing2D.CombineMode.
        /// </summary>
        /// <param name="rect">Rectangle structure to combine.</param>
        /// <param name="combineMode">CombineMode enumeration that specifies the combining operation to use.</param>
        public void SetClip(System.Drawing.Rectangle rect, System.Drawing.Drawing2D.CombineMode combineMode)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.SetClip(rect, combineMode);
            else
                this.pdfGraphics.SetClip(rect, combineMode);
        }
        
        /// <summary>
        /// Sets the clipping region of this System.Drawing.Graphics to the region that results
        /// from combining the specified System.Drawing.RectangleF structure and the current
        /// clipping region using the specified System.Drawing.Drawing2D.CombineMode
        /// enumeration.
        /// </summary>
        /// <param name="rect">RectangleF structure to combine.</param>
        /// <param name="combineMode">CombineMode enumeration that specifies the combining operation to use.</param>
        public void SetClip(System.Drawing.RectangleF rect, System.Drawing.Drawing2D.CombineMode combineMode)
        {
            if(this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.SetClip(rect, combineMode);
            else
                this.pdfGraphics.SetClip(rect, combineMode);
        }

        /// <summary>
        /// Without an order argument GDI+ prepends the matrix, so it acts in the current local
        /// coordinates before the existing transform.
        /// </summary>
        public void MultiplyTransform(System.Drawing.Drawing2D.Matrix matrix)
        {
            if (this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.MultiplyTransform(matrix);
            else
                this.pdfGraphics.MultiplyTransform(matrix);
        }

        /// <summary>
        /// With Append the matrix acts after the existing transform, in outer coordinates. With
        /// Prepend it acts before it. Both choices are passed unchanged to the active target.
        /// </summary>
        public void MultiplyTransform(System.Drawing.Drawing2D.Matrix matrix, System.Drawing.Drawing2D.MatrixOrder order)
        {
            if (this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.MultiplyTransform(matrix, order);
            else
                this.pdfGraphics.MultiplyTransform(matrix, order);
        }

        /// <summary>
        /// The angle is in degrees and is prepended. On a y-down GDI+ surface a positive angle
        /// turns clockwise, for example 90 maps (1,0) to (0,1).
        /// </summary>
        public void RotateTransform(float angle)
        {
            if (this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.RotateTransform(angle);
            else
                this.pdfGraphics.RotateTransform(angle);
        }

        /// <summary>
        /// The order decides whether the rotation is about the local origin (Prepend) or applied
        /// after the current transform (Append).
        /// </summary>
        public void RotateTransform(float angle, System.Drawing.Drawing2D.MatrixOrder order)
        {
            if (this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.RotateTransform(angle, order);
            else
                this.pdfGraphics.RotateTransform(angle, order);
        }

        /// <summary>
        /// The factors multiply local coordinates. For example sx 2 and sy 0.5 turn a 10 by 10
        /// square into 20 by 5. A factor of zero makes the matrix singular.
        /// </summary>
        public void ScaleTransform(float sx, float sy)
        {
            if (this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.ScaleTransform(sx, sy);
            else
                this.pdfGraphics.ScaleTransform(sx, sy);
        }

        /// <summary>
        /// With Append the scaling also multiplies any translation already in the transform. With
        /// Prepend it does not.
        /// </summary>
        public void ScaleTransform(float sx, float sy, System.Drawing.Drawing2D.MatrixOrder order)
        {
            if (this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.ScaleTransform(sx, sy, order);
            else
                this.pdfGraphics.ScaleTransform(sx, sy, order);
        }

        /// <summary>
        /// The shift is prepended, so it moves the origin in the current local units. Under a prior
        /// scale of 2, dx 10 moves the output by 20.
        /// </summary>
        public void TranslateTransform(float dx, float dy)
        {
            if (this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.TranslateTransform(dx, dy);
            else
                this.pdfGraphics.TranslateTransform(dx, dy);
        }

        /// <summary>
        /// With Append the shift is in outer units and is not affected by earlier scaling or
        /// rotation.
        /// </summary>
        public void TranslateTransform(float dx, float dy, System.Drawing.Drawing2D.MatrixOrder order)
        {
            if (this.graphicsMode == 0 /* Drawing.GraphicsMode.Default */)
                this.viewGraphics.TranslateTransform(dx, dy, order);
            else
                this.pdfGraphics.TranslateTransform(dx, dy, order);
        }
    }
}
