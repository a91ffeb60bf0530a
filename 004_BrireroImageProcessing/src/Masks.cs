using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Collections;
using Brirero.ImageProcessing;

namespace Brirero.ImageProcessing
{
    /// <summary>All methods that manipulate masks</summary>
    public class Masks
    {
        /// <summary>Shrink the seed points down to the actual mask.  </summary>
        public unsafe static bool Shrink(Bitmap bitmap,
            Bitmap mask, 
            PointF[] seedPts,
            double sdEThreshold,
            bool useChromaticInfoOnly,
            int iMaxNrIterations)
        {
            // Timestamps bracket the whole shrink; the difference is computed after the loop.
            DateTime dateTime2, dateTime1 = DateTime.Now;
            int [] sRgb = new int[3];
            int i;
            double [] linearRgb = new double[3];
            double [] pixelLab = new double[3];
            double [] seedLab = new double[3];
            // One CIELab row per seed point, filled once before any mask pixel is tested.
            double[,] CLabSeeds = new double[seedPts.GetLength(0),3];
            double dE;

            Statistics stats = new Statistics(bitmap);

            for (i = 0; i < seedPts.Length; i++)
            {
                // A 3x3 window centred on the rounded seed, e.g. seed (10.4, 5.6) gives X=9, Y=5,
                // so the seed colour is a local mean rather than a single noisy pixel.
                Rectangle r= new Rectangle((int)Math.Round(seedPts[i].X-1f), (int)Math.Round(seedPts[i].Y-1f), 3,3);

                stats.Rectangle = r;
                // The mean is linearised before the Lab conversion, so seeds and pixels go through
                // the same GammaRGBToRGB then sRGBToCIELab chain and their distances are
                // comparable.
                ColorUtil.GammaRGBToRGB(stats.Mean(),linearRgb);
                ColorUtil.sRGBToCIELab(linearRgb, seedLab);

                Algebra.SetMatrixRow(CLabSeeds, seedLab,i);
            }



            Rectangle loopBounds = new Rectangle(0, 0, bitmap.Width, bitmap.Height);

            // Warning: Only loop and change the dimensions of the mask untill all
            // has been changed to line up with the image. Do not use the informtion
            // contained in the mask, it still has old information. Use the data in
            // changedPts for this.
            Rectangle maskBounds = new Rectangle(0, 0, bitmap.Width, bitmap.Height);

            // The image is locked as 24bpp and the mask as 1bpp for the whole loop, and both are
            // unlocked only after it ends. Any early return added inside the loop must unlock them
            // first.
            BitmapData imageData = bitmap.LockBits(maskBounds,
                ImageLockMode.ReadOnly,
                PixelFormat.Format24bppRgb);

            BitmapData maskData = mask.LockBits(maskBounds,
                ImageLockMode.ReadWrite,
                PixelFormat.Format1bppIndexed);

            byte* pixelMask0 = (byte*)maskData.Scan0.ToPointer();
            int maskStride = maskData.Stride;


            int nrPixelsTotal = 0, nrPixel, nrIterations = 0;
            int lineCount;
            ArrayList changedPts;
            Point [] changedLine;
            int j;
            int x, y;


            // Each pass clears mask pixels whose colour is within the threshold of some seed. It
            // repeats until a pass clears nothing or the iteration limit is reached.
            do
            {

                lineCount = 0;
                nrPixel = 0;
                nrIterations++;
                // The pixels to test are the mask's border points inside the area that changed
                // in the previous pass (the whole image in the first).
                changedPts = new ArrayList();
                changedPts.Add(Image1.GetBorderPoints(maskData, loopBounds));

                // Reset the rectangles before each loop
                loopBounds.Height = 0;
                loopBounds.Width = 0;

               

                for (i = 0; i < changedPts.Count; i++)
                {
                    changedLine = (Point [])changedPts[i];

                    for (j = 0; j < changedLine.Length; j++)
                    {
                        x = changedLine[j].X;
                        y = changedLine[j].Y;

                        if(!loopBounds.Contains(new Point(x,y)))
                        {
                            loopBounds = Rectangle.Union(loopBounds, new Rectangle(x, y, 1, 1));
                        }
                    

                        Image24.GetPixel(imageData, x, y, sRgb);
                        ColorUtil.GammaRGBToRGB(sRgb, linearRgb);
                        ColorUtil.sRGBToCIELab(linearRgb, pixelLab);


                        // A pixel is cleared as soon as it matches any seed, so the order of the
                        // seeds does not change the result.
                        for(int k = 0; k < seedPts.Length; k++)
                        {
                            Algebra.GetMatrixRow(CLabSeeds, seedLab, k);

                            // dC compares chroma only, so lightness differences such as shading
                            // are ignored. dE also includes lightness.
                            if ( useChromaticInfoOnly )
                            {
                                dE =  ColorUtil.CIELabTodC( pixelLab, seedLab);

                            }
                            else
                            {
                                dE =  ColorUtil.CIELabTodE( pixelLab, seedLab);

                            }

                            // The comparison is strict, so a distance exactly equal to
                            // sdEThreshold keeps the pixel set.
                            if (dE < sdEThreshold)
                            {

                                Image1.SetPixel(pixelMask0, maskStride, x, y, false);
                                nrPixel++;
                                break;// we don't need to check against any other seedPoints
                            }
                        }
                    }

                    lineCount += changedLine.Length;
                }
                nrPixelsTotal += nrPixel;

// Now loop again in the reduced area

            } while (nrPixel > 0 && (nrIterations < iMaxNrIterations || iMaxNrIterations < 0));

            dateTime2 = DateTime.Now;
            dateTime2.Subtract(dateTime1);
            mask.UnlockBits(maskData);
            bitmap.UnlockBits(imageData);

            // Returns false when the last pass still cleared pixels, which means the iteration
            // limit stopped the shrink before it converged.
            if (nrPixel > 0)// if pixels were still changing, the mask has not been
                            // shrunk completely, so we cannot return without errors
            {
                return false;
            }
            else
            {
                return true;
            }
        }
    }
}
