/*
 * Draws signature strings as line strokes, either onto a caller's Graphics or into a new bitmap.
 * Point data starts after the first five characters, four characters per point, and one shared pen
 * is recoloured and resized on every Render call.
 */
using System;
using System.Drawing;

namespace Norlanor.Util
{
    public class SignatureUtil
    {
        static Pen s_sigPen;

        public static Bitmap ToBitmap(string signaureData)
        {
            return ToBitmap(signaureData, Color.Black, Color.White);
        }

        public static Bitmap ToBitmap(string signatureData, Color forecolor, Color backcolor)
        {
            SignatureMetaData meta = new SignatureMetaData(signatureData);
            // The metadata size is held to at least 1x1 because Bitmap rejects zero dimensions.
            Bitmap image = new Bitmap(Math.Max(1, meta.Width), Math.Max(1, meta.Height));
            using (Graphics gx = Graphics.FromImage(image)) 
            {
                gx.Clear(backcolor);
                Render(gx, 0, 0, 1.0f, 1.0f, 3, forecolor, signatureData);
            }

            return image;
        }

        /// <summary>
        /// Each coordinate is offset + (value * scaleFactor) * zoomFactor, truncated to int; e.g. x
        /// 10, scale 2, zoom 1.5 and offset 5 give 35.
        /// </summary>
        public static void Render(Graphics gx, int xOffset, int yOffset, float zoomFactor, float scaleFactor, int lineWidth, Color foreColor, string signatureData)
        {
            // Five characters or fewer hold no point data.
            if (String.IsNullOrEmpty(signatureData) || signatureData.Length <= 5)
                return;

            int preX = 0;
            int preY = 0;    
            if (s_sigPen == null)
                s_sigPen = new Pen(Color.Black);

            s_sigPen.Color = foreColor;
            s_sigPen.Width = lineWidth * scaleFactor;
            SignatureMetaData meta = new SignatureMetaData(signatureData);

            for (int i = 5; i < signatureData.Length-1; i += 4)
            {
                int x = (int)Base36Util.Decode(signatureData.Substring(i, 2));
                int y = (int)Base36Util.Decode(signatureData.Substring(i+2, 2));
                // A y of 600 or more starts a new stroke: the point, with 600 taken from y, only
                // becomes the next line's start, e.g. y 650 moves to y 50.
                if (y >= 600)
                {
                    preX = x;
                    preY = y - 600;
                    continue;
                }

                // Flipped signatures mirror both points against the metadata width and height,
                // turning the drawing half a turn.
                if (meta.WasFlipped)
                    gx.DrawLine(s_sigPen, 
                                (int)(xOffset+((meta.Width - preX) * scaleFactor) * zoomFactor), 
                                (int)(yOffset+((meta.Height - preY) * scaleFactor) * zoomFactor),
                                (int)(xOffset+((meta.Width - x) * scaleFactor) * zoomFactor), 
                                (int)(yOffset+((meta.Height - y) * scaleFactor) * zoomFactor));
                else
                    gx.DrawLine(s_sigPen, 
                                (int)(xOffset+(preX * scaleFactor) * zoomFactor), 
                                (int)(yOffset+(preY * scaleFactor) * zoomFactor),
                                (int)(xOffset+(x * scaleFactor) * zoomFactor), 
                                (int)(yOffset+(y * scaleFactor) * zoomFactor));                
                preX = x;
                preY = y;
            }
        }
    }
}
