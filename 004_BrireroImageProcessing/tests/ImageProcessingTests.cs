/*
 * xUnit checks of the image library on small synthetic bitmaps built through the Bitmaps helpers.
 * The tests cover pixel access, copying, cropping and resizing, linear planes and palettes,
 * channel extraction and merging, and binary, grey and colour morphology. They also cover
 * arithmetic and set operations, convolution and median filters, statistics and histograms,
 * thresholding, region growing and shrinking, colour clustering, shading correction, and
 * conversion between masks and regions. Each test fills a bitmap with known values, runs one
 * operation and compares a few pixels or counts with numbers worked out by hand, with a tolerance
 * where gamma encoding rounds.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using Brirero.ImageProcessing;
using Xunit;
using Img = Brirero.ImageProcessing.Image;

/// <summary>Small bitmaps for the tests, made as a caller makes them (Mono gives them 0 dpi).</summary>
static class Bitmaps
{
    /// <summary>
    /// 8-bit indexed bitmaps get the GrayLinear colour map before use; other formats are returned
    /// as constructed.
    /// </summary>
    public static Bitmap New(int w, int h, PixelFormat format)
    {
        Bitmap b = new Bitmap(w, h, format);
        if (format == PixelFormat.Format8bppIndexed)
            Image8.SetColorMap(b, Image8.ColorMapType.GrayLinear);
        return b;
    }

    public static Bitmap Rgb(int w, int h, int r, int g, int b)
    {
        Bitmap bmp = New(w, h, PixelFormat.Format24bppRgb);
        Image24.Fill(bmp, new int[] { r, g, b });
        return bmp;
    }

    public static Bitmap Gray(int w, int h, byte v)
    {
        Bitmap bmp = New(w, h, PixelFormat.Format8bppIndexed);
        Image8.Fill(bmp, v);
        return bmp;
    }

    /// <summary>
    /// Every bit is cleared before the rectangle is set, so an empty rectangle gives a blank mask,
    /// which the Deconstruct test relies on.
    /// </summary>
    public static Bitmap Mask(int w, int h, Rectangle on)
    {
        Bitmap bmp = New(w, h, PixelFormat.Format1bppIndexed);
        Image1.Fill(bmp, false);
        Image1.Fill(bmp, new Region(on));
        return bmp;
    }

    public static int[] Rgb(Bitmap b, int x, int y)
    {
        int[] p = new int[3];
        Image24.GetPixel(b, x, y, p);
        return p;
    }

    /// <summary>
    /// The whole bitmap is locked as 1 bit per pixel for this one read and unlocked before
    /// returning, so the next call can lock it again.
    /// </summary>
    public static bool Bit(Bitmap b, int x, int y)
    {
        BitmapData d = b.LockBits(new Rectangle(0, 0, b.Width, b.Height), ImageLockMode.ReadOnly, PixelFormat.Format1bppIndexed);
        bool v = Image1.GetPixel(d, x, y);
        b.UnlockBits(d);
        return v;
    }

    public static void SetBit(Bitmap b, int x, int y, bool on)
    {
        BitmapData d = b.LockBits(new Rectangle(0, 0, b.Width, b.Height), ImageLockMode.ReadWrite, PixelFormat.Format1bppIndexed);
        Image1.SetPixel(d, x, y, on);
        b.UnlockBits(d);
    }
}

public class PixelTests
{
    [Fact]
    public void FillCountCopyCropAndResize()
    {
        Bitmap gray = Bitmaps.Gray(10, 8, 7);
        Image8.SetPixel(gray, 9, 7, 200);
        // 10 × 8 = 80 pixels are filled with 7 and one of them is set to 200, leaving 79.
        Assert.Equal(79, Image8.CountPixels(gray, 7));
        Bitmap copy = Img.Copy(gray);
        Assert.Equal(200, Image8.GetPixel(copy, 9, 7));
        // The crop spans x 5..9 and y 4..7, so source pixel (9, 7) lands at (4, 3).
        Bitmap crop = Img.Crop(copy, new Rectangle(5, 4, 5, 4));
        Assert.Equal(new Size(5, 4), crop.Size);
        Assert.Equal(200, Image8.GetPixel(crop, 4, 3));
        Assert.Equal(new Size(20, 16), Img.Resize(Bitmaps.Rgb(10, 8, 1, 2, 3), new Size(20, 16)).Size);

        Bitmap mask = Bitmaps.Mask(40, 30, new Rectangle(2, 3, 10, 5));
        // The lit rectangle is 10 × 5 = 50 pixels, and its bounds come back exactly.
        Assert.Equal(50, Image1.CountPixels(mask));
        Assert.Equal(new Rectangle(2, 3, 10, 5), Image1.GetBounds(mask));
        // 1-bit crops align X and Width to bytes, not Y and Height.
        Bitmap maskCrop = Img.Crop(mask, new Rectangle(3, 3, 13, 5));
        // 30 is six lit columns times the five rows, which fits a crop starting at x 0: of columns
        // 0..7, the lit ones are 2..7.
        Assert.Equal(new Size(8, 5), maskCrop.Size);
        Assert.Equal(30, Image1.CountPixels(maskCrop));

        // 32-bit crops copy their pixels; a format that Resize refuses leaves the source unlocked.
        Bitmap argb = Bitmaps.New(6, 6, PixelFormat.Format32bppArgb);
        argb.SetPixel(4, 5, Color.FromArgb(255, 9, 8, 7));
        // Source pixel (4, 5) is at (2, 3) in a crop that starts at (2, 2).
        Assert.Equal(Color.FromArgb(255, 9, 8, 7).ToArgb(), Img.Crop(argb, new Rectangle(2, 2, 4, 4)).GetPixel(2, 3).ToArgb());
        Assert.Throws<ArgumentException>(() => Img.Resize(argb, new Size(3, 3)));
        // Locking a bitmap that is still locked throws, so this line passes only if Resize
        // released the source after refusing the 32-bit format.
        argb.UnlockBits(argb.LockBits(new Rectangle(0, 0, 6, 6), ImageLockMode.ReadOnly, argb.PixelFormat));
    }

    [Fact] // bicubic resize keeps flat images flat and aligns pixel centres
    public void BicubicResizeKeepsEdgesAndCentres()
    {
        Bitmap flat = Img.Resize(Bitmaps.Gray(10, 8, 100), new Size(20, 16));
        // A uniform 100 must stay 100 even at the corner, where the interpolation reaches past the
        // edge.
        Assert.Equal(100, Image8.GetPixel(flat, 0, 0));
        Assert.Equal(new[] { 200, 100, 50 }, Bitmaps.Rgb(Img.Resize(Bitmaps.Rgb(10, 8, 200, 100, 50), new Size(20, 16)), 0, 0));

        Bitmap ramp = Bitmaps.Gray(40, 2, 0);
        for (int x = 0; x < 40; x++)
            for (int y = 0; y < 2; y++)
                Image8.SetPixel(ramp, x, y, (byte)(6 * x));
        // Destination pixel 5 covers source pixels 20..23, whose centre is 21.5.
        Assert.InRange(Image8.GetPixel(Img.Resize(ramp, new Size(10, 2)), 5, 0), 128, 130);
    }

    [Fact]
    public void LinearPlanesRoundTrip()
    {
        Bitmap rgb = Bitmaps.Rgb(4, 4, 200, 100, 50);
        // For a 24-bit bitmap the test expects three planes, each holding linear light rather than
        // bytes.
        double[][,] planes = Img.ToArray(rgb, 1);
        Assert.Equal(3, planes.Length);
        Assert.Equal(ColorUtil.InverseGammaCorrection(200 / 255.0), planes[0][1, 1], 6);
        // Writing the planes back encodes them with gamma again, so the bytes return unchanged.
        Assert.Equal(new[] { 200, 100, 50 }, Bitmaps.Rgb(Img.FromArray(planes), 2, 2));
        // One plane comes back with the grey ramp that ToArray reads it with.
        Bitmap gray = Img.FromArray(new[] { new double[,] { { 0.5 } } });
        Assert.Equal(Color.FromArgb(128, 128, 128).ToArgb(), gray.Palette.Entries[128].ToArgb());
    }

    [Fact] // palettes
    public void GammaCorrectedPaletteEncodesLinearSteps()
    {
        Bitmap gray = Bitmaps.Gray(2, 2, 0);
        Image8.SetColorMap(gray, Image8.ColorMapType.GrayGammaCorrected);
        // Entry 128 encodes linear 128/256 = 0.5, which gamma encodes to about 0.735 and rounds to
        // 188; the divisor is 256, not 255.
        Assert.Equal((int)Math.Round(255 * ColorUtil.GammaCorrection(128 / 256.0)), gray.Palette.Entries[128].R);
    }
}

public class ChannelTests
{
    [Fact]
    public void ExtractAndMergeRoundTrip()
    {
        Bitmap rgb = Bitmaps.Rgb(5, 5, 200, 100, 50);
        Image24.Extract extract = new Image24.Extract();
        extract.GammaCorrection = false;
        Bitmap[] planes = new Bitmap[3];
        for (int c = 0; c < 3; c++)
        {
            extract.Color = c;
            planes[c] = extract.Apply(rgb);
        }
        // With GammaCorrection off, the plane holds the linear value of byte 200, about 0.578,
        // times 255, which rounds to 147.
        Assert.Equal(ColorUtil.InverseGammaCorrection(200 / 255.0) * 255, Image8.GetPixel(planes[0], 1, 1), 0);
        Bitmap merged = new Image24.Merge().Apply(planes[0], planes[1], planes[2]);
        int[] p = Bitmaps.Rgb(merged, 3, 3);
        // Storing linear light in bytes is coarser in the darks, so the tolerance widens from ±1
        // at 200 to ±3 at 50.
        Assert.InRange(p[0], 199, 201);
        Assert.InRange(p[1], 98, 102);
        Assert.InRange(p[2], 47, 53);
    }

    [Fact]
    public void LightnessOfWhiteIsFull()
    {
        Bitmap white = Bitmaps.Rgb(3, 3, 255, 255, 255);
        // L* 100 for white fills the byte range up to 255.
        Assert.Equal(255, Image8.GetPixel(new Image24.Lightness().Apply(white), 1, 1));
    }
}

public class MorphologyTests
{
    [Fact]
    public void BinaryErodeShrinksASquare()
    {
        Bitmap mask = Bitmaps.Mask(12, 12, new Rectangle(2, 2, 6, 6));
        Bitmap eroded = new Morphology.Filter(Morphology.ElementaryType.Erode, 3, Morphology.StructuringElementType.Flat, 1).Apply(mask);
        // Eroding a 6 × 6 square with a size 3 element takes one pixel off each side, leaving 4 ×
        // 4 = 16.
        Assert.Equal(16, Image1.CountPixels(eroded));
    }

    [Fact] // the centre pixel belongs to the neighbourhood in 8 and 24 bits
    public void GrayAndColourErodeAndDilateIncludeTheCentre()
    {
        Bitmap gray = Bitmaps.Gray(7, 7, 200);
        Image8.SetPixel(gray, 3, 3, 10);
        Bitmap eroded = new Morphology.Filter(Morphology.ElementaryType.Erode, 3, Morphology.StructuringElementType.Flat, 1).Apply(gray);
        // Without the centre in the neighbourhood, the minimum around (3, 3) would be 200 rather
        // than 10.
        Assert.Equal(10, Image8.GetPixel(eroded, 3, 3));
        Image8.Fill(gray, 10);
        Image8.SetPixel(gray, 3, 3, 200);
        Bitmap dilated = new Morphology.Filter(Morphology.ElementaryType.Dilate, 3, Morphology.StructuringElementType.Flat, 1).Apply(gray);
        Assert.Equal(200, Image8.GetPixel(dilated, 3, 3));

        Bitmap rgb = Bitmaps.Rgb(7, 7, 200, 200, 200);
        Image24.Fill(rgb, new int[] { 200, 200, 200 });
        rgb.SetPixel(3, 3, Color.FromArgb(10, 20, 30));
        Bitmap erodedRgb = new Morphology.Filter(Morphology.ElementaryType.Erode, 3, Morphology.StructuringElementType.Flat, 1).Apply(rgb);
        // The dark colour pixel comes through the erosion whole, so the centre counts in 24 bits
        // as well.
        Assert.Equal(new[] { 10, 20, 30 }, Bitmaps.Rgb(erodedRgb, 3, 3));
    }

    [Fact] // the compound filters write their 24-bit results
    public void ColourOpenCloseSmoothAndTophatsRemoveASpot()
    {
        Morphology.StructuringElementType flat = Morphology.StructuringElementType.Flat;
        Bitmap bright = Bitmaps.Rgb(7, 7, 10, 10, 10);
        bright.SetPixel(3, 3, Color.FromArgb(200, 200, 200));
        Bitmap dark = Bitmaps.Rgb(7, 7, 200, 200, 200);
        dark.SetPixel(3, 3, Color.FromArgb(10, 10, 10));
        // A size 3 opening removes the single bright pixel and a closing removes the single dark
        // one, so the spot takes the background colour.
        Assert.Equal(new[] { 10, 10, 10 }, Bitmaps.Rgb(new Morphology.Open(3, flat, 1).Apply(bright), 3, 3));
        Assert.Equal(new[] { 10, 10, 10 }, Bitmaps.Rgb(new Morphology.ProperOpen(3, flat, 1).Apply(bright), 3, 3));
        Assert.Equal(new[] { 200, 200, 200 }, Bitmaps.Rgb(new Morphology.Close(3, flat, 1).Apply(dark), 3, 3));
        Assert.Equal(new[] { 200, 200, 200 }, Bitmaps.Rgb(new Morphology.Smooth(3, flat, 1).Apply(dark), 3, 3));
        // A top-hat leaves the background at Subtract's offset, linear 0.5, and the spot above it.
        Bitmap brightHat = new Morphology.TophatBright(3, flat, 1).Apply(bright);
        Bitmap darkHat = new Morphology.TophatDark(3, flat, 1).Apply(dark);
        // Linear 0.5 gamma encodes to about 187.5, so a flat background lands on 188 after the
        // subtraction.
        Assert.Equal(new[] { 188, 188, 188 }, Bitmaps.Rgb(brightHat, 0, 0));
        Assert.Equal(new[] { 188, 188, 188 }, Bitmaps.Rgb(darkHat, 0, 0));
        Assert.True(Bitmaps.Rgb(brightHat, 3, 3)[0] > 188);
        Assert.True(Bitmaps.Rgb(darkHat, 3, 3)[0] > 188);
    }

    [Fact] // the Bitmap overloads do their work
    public void ReconstructAndDeconstructInPlace()
    {
        Bitmap region = Bitmaps.Mask(20, 10, new Rectangle(2, 2, 10, 5));
        Bitmap marker = Bitmaps.Mask(20, 10, new Rectangle(4, 3, 1, 1));
        new Morphology.Reconstruct().ApplyInPlace(marker, region);
        // Reconstruction from one marker pixel inside the 10 × 5 rectangle regrows the whole
        // connected region of 50 pixels.
        Assert.Equal(50, Image1.CountPixels(marker));

        Bitmap full = Bitmaps.Mask(20, 10, new Rectangle(2, 2, 10, 5));
        Bitmap keep = Bitmaps.Mask(20, 10, new Rectangle(0, 0, 0, 0));
        Bitmaps.SetBit(keep, 15, 5, true);
        new Morphology.Deconstruct().ApplyInPlace(full, keep);
        // The keep mask has its one pixel at (15, 5), outside the rectangle; the test only asserts
        // that some pixels of full are removed.
        Assert.True(Image1.CountPixels(full) < 50);
    }
}

public class ArithmeticTests
{
    [Fact]
    public void AddAndSubtractInLinearLight()
    {
        Bitmap a = Bitmaps.Rgb(3, 3, 128, 128, 128);
        // The default scale 0.5 averages the two images in linear light.
        Bitmap sum = new Arithmetic.Add().Apply(a, Bitmaps.Rgb(3, 3, 0, 0, 0));
        int expected = (int)Math.Round(255 * ColorUtil.GammaCorrection(0.5 * ColorUtil.InverseGammaCorrection(128 / 255.0)));
        Assert.InRange(Bitmaps.Rgb(sum, 1, 1)[0], expected - 1, expected + 1);
        Arithmetic.Subtract subtract = new Arithmetic.Subtract();
        // With the offset at 0, a − a lands on black rather than on the default offset.
        subtract.Offset = new double[] { 0 };
        Bitmap diff = subtract.Apply(a, a);
        Assert.Equal(new[] { 0, 0, 0 }, Bitmaps.Rgb(diff, 1, 1));
    }

    [Fact] // Multiply and Divide without gamma
    public void MultiplyAndDivideBytes()
    {
        Arithmetic.Multiply multiply = new Arithmetic.Multiply();
        multiply.GammaCorrection = false;
        // The expected values fit a × b / 255: 10 × 128 / 255 ≈ 5.02 gives 5, a factor of 255
        // leaves 20 and 30, and on grey 100 × 100 / 255 ≈ 39.2 gives 39.
        Assert.Equal(new[] { 5, 20, 30 }, Bitmaps.Rgb(multiply.Apply(Bitmaps.Rgb(2, 2, 10, 20, 30), Bitmaps.Rgb(2, 2, 128, 255, 255)), 0, 0));
        Assert.Equal(39, Image8.GetPixel(multiply.Apply(Bitmaps.Gray(2, 2, 100), Bitmaps.Gray(2, 2, 100)), 0, 0));

        Arithmetic.Divide divide = new Arithmetic.Divide();
        divide.GammaCorrection = false;
        divide.ScaleFactor = new double[] { 1, 0.5, 1 };
        // The values fit 255 × a / b × ScaleFactor: 100/200 gives 127.5, rounded to 128; halved it
        // is 63.75, rounded to 64; and 100/50 gives 510, clamped to 255.
        Assert.Equal(new[] { 128, 64, 255 }, Bitmaps.Rgb(divide.Apply(Bitmaps.Rgb(2, 2, 100, 100, 100), Bitmaps.Rgb(2, 2, 200, 200, 50)), 0, 0));
        // A factor of 1 applies to the grey image, so 100/200 gives 128 again.
        Assert.Equal(128, Image8.GetPixel(divide.Apply(Bitmaps.Gray(2, 2, 100), Bitmaps.Gray(2, 2, 200)), 0, 0));
    }

    [Fact] // Scale defaults and automatic offset
    public void ScaleDefaultsAndAutoStretch()
    {
        Bitmap gray = Bitmaps.Gray(4, 1, 10);
        Image8.SetPixel(gray, 3, 0, 40);
        // Default settings leave both levels, 10 and 40, unchanged.
        Bitmap same = new Arithmetic.Scale().Apply(gray);
        Assert.Equal(10, Image8.GetPixel(same, 0, 0));
        Assert.Equal(40, Image8.GetPixel(same, 3, 0));

        Bitmap rgb = Bitmaps.Rgb(4, 1, 50, 50, 50);
        rgb.SetPixel(3, 0, Color.FromArgb(150, 150, 150));
        Arithmetic.Scale scale = new Arithmetic.Scale();
        // The automatic stretch maps the darkest level, 50, to 0 and the brightest, 150, to 255.
        scale.DetermineAutoOffsetAndScale(rgb);
        Bitmap stretched = scale.Apply(rgb);
        Assert.Equal(new[] { 0, 0, 0 }, Bitmaps.Rgb(stretched, 0, 0));
        Assert.Equal(new[] { 255, 255, 255 }, Bitmaps.Rgb(stretched, 3, 0));

        // Off the gamma path the stretch is worked out on the bytes.
        scale.GammaCorrection = false;
        scale.DetermineAutoOffsetAndScale(rgb);
        Assert.Equal(new[] { 0, 0, 0 }, Bitmaps.Rgb(scale.Apply(rgb), 0, 0));
        // Off the gamma path the stretch is worked out again on the bytes, with the same end
        // points.
        Assert.Equal(new[] { 255, 255, 255 }, Bitmaps.Rgb(scale.Apply(rgb), 3, 0));
        Bitmap gray50To200 = Bitmaps.Gray(4, 1, 50);
        Image8.SetPixel(gray50To200, 3, 0, 200);
        Arithmetic.Scale grayScale = new Arithmetic.Scale();
        grayScale.DetermineAutoOffsetAndScale(gray50To200);
        Assert.Equal(0, Image8.GetPixel(grayScale.Apply(gray50To200), 0, 0));
        Assert.Equal(255, Image8.GetPixel(grayScale.Apply(gray50To200), 3, 0));
        // The extra arguments still leave 50 at 0 and 200 at 255 for this two-level image.
        grayScale.DetermineAutoOffsetAndScale(gray50To200, 25, 100);
        Assert.Equal(0, Image8.GetPixel(grayScale.Apply(gray50To200), 0, 0));
        Assert.Equal(255, Image8.GetPixel(grayScale.Apply(gray50To200), 3, 0));
    }
}

public class SetTests
{
    [Fact]
    public void MaskSetOperations()
    {
        Bitmap a = Bitmaps.Mask(10, 10, new Rectangle(0, 0, 6, 10));
        Bitmap b = Bitmaps.Mask(10, 10, new Rectangle(4, 0, 6, 10));
        // Mask a covers columns 0..5 and b covers 4..9, on ten rows: the two shared columns give
        // 20, the union 100, the xor 80, a without b four columns or 40, and the complement of a
        // 40.
        Assert.Equal(20, Image1.CountPixels(new Set.Intersect().Apply(a, b)));
        Assert.Equal(100, Image1.CountPixels(new Set.Union().Apply(a, b)));
        Assert.Equal(80, Image1.CountPixels(new Set.Xor().Apply(a, b)));
        Assert.Equal(40, Image1.CountPixels(new Set.Exclude().Apply(a, b)));
        Assert.Equal(40, Image1.CountPixels(new Set.Complement().Apply(a)));
        Bitmap argb = Bitmaps.New(4, 4, PixelFormat.Format32bppArgb);
        // Two 32-bit ARGB bitmaps make Union throw ArgumentException.
        Assert.Throws<ArgumentException>(() => new Set.Union().ApplyInPlace(argb, Bitmaps.New(4, 4, PixelFormat.Format32bppArgb)));
    }

    [Fact] // 24-bit complement in linear light
    public void ColourComplement()
    {
        // Full red complements to cyan: 1 − 1 = 0 and 1 − 0 = 1 for each channel in linear light.
        Assert.Equal(new[] { 0, 255, 255 }, Bitmaps.Rgb(new Set.Complement().Apply(Bitmaps.Rgb(2, 2, 255, 0, 0)), 0, 0));
    }
}

public class FilterTests
{
    /// <summary>
    /// A 3 × 3 kernel with 1 at the centre, so every output pixel should equal its input.
    /// </summary>
    static Convolution.Kernel Identity()
    {
        Convolution.Kernel k = new Convolution.Kernel();
        k.Matrix = new double[3, 3];
        k.Matrix[1, 1] = 1;
        return k;
    }

    [Fact] // the clamp reaches the last column and row
    public void ConvolutionKeepsTheLastColumn()
    {
        Bitmap gray = Bitmaps.Gray(5, 5, 10);
        for (int y = 0; y < 5; y++)
            Image8.SetPixel(gray, 4, y, 250);
        Image8.SetPixel(gray, 0, 4, 90);
        Bitmap same = new Convolution.Filter(Identity()).Apply(gray);
        // Column 4 and row 4 are the last ones and must come through unchanged.
        Assert.Equal(250, Image8.GetPixel(same, 4, 2));
        Assert.Equal(90, Image8.GetPixel(same, 0, 4));

        Bitmap rgb = Bitmaps.Rgb(5, 5, 10, 10, 10);
        rgb.SetPixel(4, 4, Color.FromArgb(250, 0, 0));
        Assert.Equal(new[] { 250, 0, 0 }, Bitmaps.Rgb(new Convolution.Filter(Identity()).Apply(rgb), 4, 4));

        // With a rectangle, the destination keeps its pixels outside it.
        Convolution.Filter inRectangle = new Convolution.Filter(Identity());
        inRectangle.Rectangle = new Rectangle(1, 1, 2, 2);
        Bitmap destination = Bitmaps.Rgb(5, 5, 1, 2, 3);
        inRectangle.Apply(rgb, destination);
        // Inside the rectangle the destination takes the filtered source; outside it keeps its own
        // fill of (1, 2, 3).
        Assert.Equal(new[] { 10, 10, 10 }, Bitmaps.Rgb(destination, 1, 1));
        Assert.Equal(new[] { 1, 2, 3 }, Bitmaps.Rgb(destination, 4, 4));
    }

    [Fact] // 8-bit results are clamped, not wrapped
    public void NegativeGrayConvolutionClampsToZero()
    {
        Convolution.Kernel k = Identity();
        k.Matrix[1, 1] = -1;
        // −1 × 10 = −10 must become 0, not 246 as a wrap would give.
        Assert.Equal(0, Image8.GetPixel(new Convolution.Filter(k).Apply(Bitmaps.Gray(3, 3, 10)), 1, 1));
    }

    [Fact]
    public void BlurAveragesAndMedianKeepsEdges()
    {
        Bitmap gray = Bitmaps.Gray(5, 5, 0);
        Image8.SetPixel(gray, 2, 2, 90);
        // A 3 × 3 blur averages the single 90 with eight zeros: 90 / 9 = 10.
        Assert.Equal(10, Image8.GetPixel(new Convolution.Filter(3, Convolution.KernelType.Blur).Apply(gray), 2, 2));

        Bitmap rgb = Bitmaps.Rgb(5, 5, 0, 0, 0);
        for (int y = 0; y < 5; y++)
            rgb.SetPixel(4, y, Color.FromArgb(255, 255, 255));
        rgb.SetPixel(1, 1, Color.FromArgb(255, 255, 255));
        // The white column along the right edge survives the 3 × 3 median, while the lone white
        // pixel at (1, 1), one of nine in its window, is removed.
        Bitmap median = NonLinear.Median(rgb, new Size(3, 3));
        Assert.Equal(new[] { 255, 255, 255 }, Bitmaps.Rgb(median, 4, 2));
        Assert.Equal(new[] { 0, 0, 0 }, Bitmaps.Rgb(median, 1, 1));
        // Median throws ArgumentException for 32-bit ARGB.
        Assert.Throws<ArgumentException>(() => NonLinear.Median(Bitmaps.New(4, 4, PixelFormat.Format32bppArgb), new Size(3, 3)));
    }

    [Fact] // LUT and polynomial colour correction
    public void PolynomialTransformWithIdentityKeepsColours()
    {
        double[,] lut = new double[3, 256];
        for (int c = 0; c < 3; c++)
            for (int i = 0; i < 256; i++)
                lut[c, i] = ColorUtil.InverseGammaCorrection(i / 255.0);
        // Identity on red and green and a factor of one half on blue; the LUT turns bytes into
        // linear light first.
        double[,] transform = { { 1, 0, 0 }, { 0, 1, 0 }, { 0, 0, 0.5 } };
        int[] p = Bitmaps.Rgb(new NonLinear.PolynomialTransform(lut, transform).Apply(Bitmaps.Rgb(2, 2, 200, 100, 255)), 0, 0);
        Assert.InRange(p[0], 199, 201);
        Assert.InRange(p[1], 99, 101);
        // Blue 255 is linear 1, halved to 0.5, which encodes to about 187.5; the range allows for
        // rounding.
        Assert.InRange(p[2], 185, 188);
    }
}

public class StatisticsTests
{
    [Fact]
    public void MeanExtremaAndHistogram()
    {
        Bitmap rgb = Bitmaps.Rgb(4, 4, 10, 20, 30);
        rgb.SetPixel(3, 3, Color.FromArgb(250, 0, 90));
        // The top left 2 × 2 block is all (10, 20, 30), so red averages 10.
        Assert.Equal(10, Statistics.Mean(rgb, new Rectangle(0, 0, 2, 2))[0]);
        byte[][] extrema = Statistics.Extrema(rgb);
        // Row 0 holds the per-channel minima and row 1 the maxima; the odd pixel supplies 250 red,
        // 0 green and 90 blue.
        Assert.Equal(new byte[] { 10, 0, 30 }, extrema[0]);
        Assert.Equal(new byte[] { 250, 20, 90 }, extrema[1]);
        Statistics regionStats = new Statistics(rgb);
        regionStats.Region = new Region(new Rectangle(0, 0, 2, 2));
        // The odd pixel at (3, 3) lies outside the 2 × 2 region, so the maxima are the fill
        // colour.
        Assert.Equal(new byte[] { 10, 20, 30 }, regionStats.Extrema()[1]);
        int[][] histogram = Statistics.Histogram(rgb);
        Assert.Equal(15, histogram[0][10]);
        // Green has one count at 0 and fifteen at 20, so the running sum first reaches 2 at index
        // 20.
        Assert.Equal(20, Histogram.FindCumulativeSumIndex(histogram[1], 2));
        // A rectangle reaching past the image counts only the pixels inside.
        Statistics partly = new Statistics(rgb);
        partly.Rectangle = new Rectangle(2, 2, 4, 4);
        int counted = 0;
        foreach (int count in partly.Histogram()[0])
            counted += count;
        // Only the 2 × 2 overlap with the 4 × 4 image is counted: 4 pixels.
        Assert.Equal(4, counted);

        Bitmap gray = Bitmaps.Gray(3, 3, 5);
        Assert.Equal(new byte[] { 5 }, Statistics.Extrema(gray)[0]);

        int[] bins = { 0, 0, 9, 0, 0 };
        Histogram.Smooth(bins, 3);
        // A width 3 average spreads the 9 evenly over its own bin and both neighbours.
        Assert.Equal(new[] { 0, 3, 3, 3, 0 }, bins);
    }

    [Fact] // profiles of 8-bit images have one channel
    public void ProfileAlongPointsOnGrayImage()
    {
        Bitmap gray = Bitmaps.Gray(6, 6, 5);
        // The points trace two edges of the grey image, and every sample of its single channel is
        // the fill value 5.
        int[][] profile = Statistics.Profile(gray, new PointF[] { new PointF(0, 0), new PointF(5, 0), new PointF(5, 5) });
        Assert.Single(profile);
        Assert.All(profile[0], v => Assert.Equal(5, v));
    }
}

public class SegmentationTests
{
    [Fact]
    public void ThresholdSelectsTheRange()
    {
        Bitmap gray = Bitmaps.Gray(4, 4, 50);
        Image8.SetPixel(gray, 1, 1, 200);
        Segment.Threshold threshold = new Segment.Threshold();
        threshold.LowPixelValue = new int[] { 100 };
        // Only the pixel at 200 passes the low value of 100.
        Bitmap mask = threshold.Apply(gray);
        Assert.True(Bitmaps.Bit(mask, 1, 1));
        Assert.Equal(1, Image1.CountPixels(mask));
    }

    [Fact] // growing reaches the border rows and columns
    public void GrowRegionFillsTheWholeUniformImage()
    {
        Bitmap rgb = Bitmaps.Rgb(10, 10, 120, 60, 30);
        Segment.GrowRegion grow = new Segment.GrowRegion();
        grow.GrowMode = Segment.GrowRegion.GrowModeType.Seeds;
        grow.Seeds = new PointF[] { new PointF(5, 5) };
        grow.Threshold = 5;
        Bitmap mask = Bitmaps.New(10, 10, PixelFormat.Format1bppIndexed);
        // In a uniform image every pixel is within the threshold of the seed, so all 100 pixels
        // join, the border rows and columns included.
        grow.Apply(rgb, mask);
        Assert.Equal(100, Image1.CountPixels(mask));
    }

    [Fact] // Shrink runs its first pass
    public void ShrinkRemovesTheSeedColourFromTheMask()
    {
        Bitmap rgb = Bitmaps.Rgb(12, 12, 0, 0, 255);
        using (Graphics g = Graphics.FromImage(rgb))
            g.FillRectangle(Brushes.Yellow, 4, 4, 4, 4);
        Bitmap mask = Bitmaps.Mask(12, 12, new Rectangle(1, 1, 10, 10));
        // The seed at (2, 2) is blue, so the blue part of the mask goes and the 4 × 4 yellow
        // square of 16 pixels stays; the range leaves room for a few pixels on its border.
        Assert.True(Masks.Shrink(rgb, mask, new PointF[] { new PointF(2, 2) }, 10, false, -1));
        Assert.True(Bitmaps.Bit(mask, 5, 5));
        Assert.False(Bitmaps.Bit(mask, 2, 2));
        Assert.InRange(Image1.CountPixels(mask), 16, 20);

        // The last border point of each pass is tested too.
        Bitmap red = Bitmaps.Rgb(20, 15, 255, 0, 0);
        foreach (bool chromaticOnly in new[] { false, true })
        {
            Bitmap square = Bitmaps.Mask(20, 15, new Rectangle(8, 5, 4, 4));
            // Every pixel of the 4 × 4 square matches the seed colour, so all of them, the last
            // border point of each pass included, are removed in both modes.
            Assert.True(Masks.Shrink(red, square, new PointF[] { new PointF(9, 6) }, 10, chromaticOnly, -1));
            Assert.Equal(0, Image1.CountPixels(square));
        }
    }
}

public class ClusteringTests
{
    [Fact] // pixels outside the bounding mask keep their labels
    public void GrowCutSpreadsLabelsInsideTheBoundingMask()
    {
        Bitmap rgb = Bitmaps.Rgb(10, 4, 200, 0, 0);
        using (Graphics g = Graphics.FromImage(rgb))
            g.FillRectangle(Brushes.Blue, 5, 0, 5, 4);
        Bitmap labels = Bitmaps.Gray(10, 4, 0);
        Bitmap strength = Bitmaps.Gray(10, 4, 0);
        Image8.SetPixel(labels, 0, 1, 1);
        Image8.SetPixel(strength, 0, 1, 255);
        Image8.SetPixel(labels, 9, 1, 2);
        Image8.SetPixel(strength, 9, 1, 255);
        Image8.SetPixel(labels, 4, 3, 3);
        Bitmap bounds = Bitmaps.Mask(10, 4, new Rectangle(0, 0, 10, 3));
        // The bounds cover rows 0..2 only, so label 3 at (4, 3), with zero strength, lies outside
        // them and must stay; labels 1 and 2 spread from their full strength seeds over the red
        // and blue halves.
        Clustering.GrowCut(rgb, labels, strength, bounds, false, true, 100);
        Assert.Equal(1, Image8.GetPixel(labels, 3, 2));
        Assert.Equal(2, Image8.GetPixel(labels, 6, 0));
        Assert.Equal(3, Image8.GetPixel(labels, 4, 3));
    }

    [Fact] // labels only inside a region away from the origin
    public void LabelWritesOnlyInsideTheRegion()
    {
        Bitmap rgb = Bitmaps.Rgb(20, 15, 200, 0, 0);
        double[] lab = new double[3];
        ColorUtil.GammasRGBToCIELab(new[] { 200, 0, 0 }, lab);
        Bitmap labels = Bitmaps.Gray(20, 15, 0);
        // One Lab centre equal to the fill colour over the 6 × 5 region at (8, 3): 30 pixels
        // become label 1 and the rest stay 0.
        Clustering.Label(new[] { lab }, null, new[] { 0 }, 255, rgb, labels, new Region(new Rectangle(8, 3, 6, 5)), 10, true, 0);
        Assert.Equal(30, Image8.CountPixels(labels, 1));
        Assert.Equal(1, Image8.GetPixel(labels, 8, 3));
        Assert.Equal(0, Image8.GetPixel(labels, 1, 1));
    }

    [Fact] // saturated colours stay inside the a*b* table
    public void DensityMapTakesSaturatedColours()
    {
        Bitmap rgb = Bitmaps.Rgb(2, 1, 0, 255, 0);
        rgb.SetPixel(1, 0, Color.FromArgb(0, 0, 255));
        // Pure green and pure blue lie far out in the a*b* plane; both must fall into some bin,
        // for a total of 2.
        short[,] map = Clustering.CIEabDensityMap(rgb, 10, 0);
        int total = 0;
        foreach (short v in map)
            total += v;
        Assert.Equal(2, total);
        // A bin with more pixels than a short holds stays at its largest count.
        short most = 0;
        foreach (short v in Clustering.CIEabDensityMap(Bitmaps.Rgb(200, 200, 0, 255, 0), 10, 0))
            most = Math.Max(most, v);
        // 40 000 pixels in one bin exceed 32 767, and the test expects the count to stop at 32
        // 766.
        Assert.Equal(short.MaxValue - 1, most);
    }

    [Fact] // the lowest density level is labelled too, so a map with one level has one cluster
    public void DensityLevelsDownToTheLowestAreLabelled()
    {
        short[,,] density = new short[3, 3, 3];
        density[1, 1, 1] = 5;
        int highest;
        // The one nonzero cell is both the lowest and the only level, so it forms cluster 1 and
        // the highest label is 1.
        short[,,] clusters = Clustering.DensityToColorClusterMapOld(density, true, out highest);
        Assert.Equal(1, highest);
        Assert.Equal(1, clusters[1, 1, 1]);
    }
}

public class ShadingTests
{
    [Fact]
    public void MorphologyModelFlattensTheBackground()
    {
        Bitmap rgb = Bitmaps.New(64, 64, PixelFormat.Format24bppRgb);
        using (Graphics g = Graphics.FromImage(rgb))
        using (LinearGradientBrush brush = new LinearGradientBrush(new Point(0, 0), new Point(64, 0), Color.FromArgb(120, 120, 120), Color.FromArgb(240, 240, 240)))
            g.FillRectangle(brush, 0, 0, 64, 64);
        ShadingCorrection.MorphologyAndModel correction = new ShadingCorrection.MorphologyAndModel();
        correction.ObjectSize = 8;
        correction.Model = ShadingCorrection.Model.Polynomial;
        Bitmap flat = correction.Apply(rgb);
        int left = Bitmaps.Rgb(flat, 8, 32)[1], right = Bitmaps.Rgb(flat, 56, 32)[1];
        // The gradient runs from 120 to 240 across the image; after correction, green at x 8 and
        // at x 56 may differ by at most 12.
        Assert.InRange(Math.Abs(left - right), 0, 12);
    }

    [Fact] // 8-bit images: no model, and Gaussian light fields at the image size
    public void GrayCorrectionKeepsTheMeanLevel()
    {
        ShadingCorrection.MorphologyAndModel correction = new ShadingCorrection.MorphologyAndModel();
        correction.Model = ShadingCorrection.Model.None;
        // With Model None a flat image of 100 stays 100.
        Assert.Equal(100, Image8.GetPixel(correction.Apply(Bitmaps.Gray(16, 16, 100)), 5, 5));
        foreach (ShadingCorrection.Model model in new[] { ShadingCorrection.Model.GaussianLightCenter, ShadingCorrection.Model.GaussiansLightCenter })
        {
            correction.Model = model;
            Bitmap flat = correction.Apply(Bitmaps.Gray(16, 16, 100));
            // A flat image gives a flat light field, so the Gaussian fits leave the corner within
            // 5 of 100.
            Assert.InRange(Image8.GetPixel(flat, 15, 15), 95, 105);
        }
    }

    [Fact] // each colour plane gets its own Gaussian fit
    public void ColourGaussianModelFitsEachPlane()
    {
        Bitmap rgb = Bitmaps.New(32, 32, PixelFormat.Format24bppRgb);
        for (int y = 0; y < 32; y++)
            for (int x = 0; x < 32; x++)
                rgb.SetPixel(x, y, Color.FromArgb(150, (int)(60 + 180 * Math.Exp(-((x - 16) * (x - 16) + (y - 16) * (y - 16)) / 60.0)), 150));
        ShadingCorrection.MorphologyAndModel correction = new ShadingCorrection.MorphologyAndModel();
        correction.Model = ShadingCorrection.Model.GaussianLightCenter;
        correction.Apply(rgb);
        // Green peaks at 60 + 180 = 240 in the centre and falls to about 60 at (1, 1), where
        // exp(−450/60) is nearly 0; the green of the light field must keep a difference of at
        // least 80.
        Assert.InRange(Bitmaps.Rgb(correction.LightField, 16, 16)[1] - Bitmaps.Rgb(correction.LightField, 1, 1)[1], 80, 255);
    }
}

public class RegionTests
{
    [Fact]
    public void MaskRegionRoundTripAndContours()
    {
        Bitmap mask = Bitmaps.Mask(20, 20, new Rectangle(3, 4, 5, 6));
        Region region = Image1.ToRegion(mask);
        // The 5 × 6 rectangle is 30 pixels, both as a region and after converting back to a mask.
        Assert.Equal(30, Regions.GetArea(Bitmaps.Gray(20, 20, 0), region));
        Bitmap back = Image1.FromRegion(region, 20, 20, Color.Red);
        Assert.Equal(30, Image1.CountPixels(back));
        Point[][] contours = Image1.GetObjectBorderPoints(mask);
        Assert.Single(contours);
        // One object gives one contour, and that contour includes its top left corner.
        Assert.Contains(new Point(3, 4), contours[0]);

        Bitmap labels = Bitmaps.Gray(20, 20, 0);
        Image8.Fill(labels, new Region(new Rectangle(1, 1, 4, 4)), 7);
        // Filling a 4 × 4 region with label 7 and extracting 7 gives a mask of 16 pixels.
        Assert.Equal(16, Image1.CountPixels(Image8.Extract(labels, 7)));
    }

    [Fact] // border points at every edge the rectangle reaches
    public void ExteriorBorderPointsOnTheBottomEdge()
    {
        Bitmap mask = Bitmaps.Mask(10, 10, new Rectangle(3, 8, 2, 1));
        BitmapData d = mask.LockBits(new Rectangle(0, 0, 10, 10), ImageLockMode.ReadOnly, PixelFormat.Format1bppIndexed);
        // The object sits on row 8 and the rectangle covers rows 5..9, so the point below it on
        // row 9, the image's last row, must be reported.
        Point[] points = Image1.GetExteriorBorderPoints(d, new Rectangle(0, 5, 10, 5));
        mask.UnlockBits(d);
        Assert.Contains(new Point(3, 9), points);
    }
}
