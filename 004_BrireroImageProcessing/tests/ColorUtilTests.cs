/*
 * xUnit checks of the colour conversions and the two solvers: known CIE Lab values for white, red
 * and mid grey, and agreement of the lookup table fast path with the exact conversion. It also
 * checks byte round trips through Lab and through the gamma tables, clamping of out of range
 * values, and the split of ΔE into lightness and chroma parts. The last two tests cover a straight
 * line least squares fit and a Nelder-Mead minimum of a shifted quadratic.
 */
using System;
using Brirero.ImageProcessing;
using Xunit;

public class ColorUtilTests
{
    [Fact]
    public void KnownLabValues()
    {
        double[] lab = new double[3];
        ColorUtil.GammasRGBToCIELab(new int[] { 255, 255, 255 }, lab);
        // Linear white sums each row of the RGB to XYZ matrix to the D65 white, so X/Xn, Y/Yn and
        // Z/Zn are all 1, giving L* 100 with a* and b* 0.
        Assert.Equal(100, lab[0], 2);
        Assert.Equal(0, lab[1], 2);
        Assert.Equal(0, lab[2], 2);
        ColorUtil.GammasRGBToCIELab(new int[] { 255, 0, 0 }, lab);
        Assert.Equal(53.24, lab[0], 1);
        Assert.Equal(80.09, lab[1], 1);
        Assert.Equal(67.20, lab[2], 1);
        // Byte 128 is linear about 0.216, which gives luminance Y × 100 near 21.59 and lightness
        // L* near 53.59.
        Assert.Equal(53.59, ColorUtil.GammaRGBToCIELightness(new int[] { 128, 128, 128 }), 1);
        Assert.Equal(21.59, ColorUtil.GammaRGBToCIELuminance(new int[] { 128, 128, 128 }), 1);
    }

    [Fact]
    public void ConversionsRoundTripAndFastPathAgrees()
    {
        int[] colour = { 30, 160, 220 };
        double[] lab = new double[3], fast = new double[3];
        ColorUtil.GammasRGBToCIELab(colour, lab);
        ColorUtil.GammasRGBToCIELab(colour, fast, ColorUtil.GetInverseGammaLUT(), ColorUtil.GetCIEfLUT());
        Assert.True(ColorUtil.CIELabTodE(lab, fast) < 0.01);
        int[] back = new int[3];
        ColorUtil.CIELabToGammasRGB(lab, back);
        Assert.Equal(colour, back);
        Assert.Equal(System.Drawing.Color.FromArgb(30, 160, 220), ColorUtil.CIELabToColor(lab));
        Assert.Equal(colour, ToGamma(ColorUtil.GetGammaLUT(), colour));
    }

    static int[] ToGamma(int[] lut, int[] colour)
    {
        double[] rgb = new double[3];
        ColorUtil.GammaRGBToRGB(colour, rgb, ColorUtil.GetInverseGammaLUT());
        int[] g = new int[3];
        ColorUtil.RGBToGammaRGB(rgb, g, lut);
        return g;
    }

    [Fact]
    public void OutOfRangeValuesAreClamped()
    {
        int[] g = new int[3];
        ColorUtil.RGBToGammaRGB(new double[] { -0.5, 0.5, 1.7 }, g);
        // -0.5 and 1.7 clamp to 0 and 255; 0.5 encodes to 1.055 × 0.5^(1/2.4) − 0.055 ≈ 0.735, and
        // 0.735 × 255 ≈ 187.5 rounds to 188.
        Assert.Equal(new[] { 0, 188, 255 }, g);
        Assert.Equal(System.Drawing.Color.FromArgb(0, 255, 0), ColorUtil.CIELabToColor(new double[] { 90, -150, 100 }).G == 255 ? System.Drawing.Color.FromArgb(0, 255, 0) : System.Drawing.Color.Empty);
    }

    [Fact]
    public void DistancesSeparateLightnessFromChroma()
    {
        double[] a = { 50, 10, 10 }, b = { 80, 13, 14 };
        // ΔL* is 30, Δa* is 3 and Δb* is 4, so ΔC is 5 and ΔE is √(900 + 25).
        Assert.Equal(Math.Sqrt(900 + 9 + 16), ColorUtil.CIELabTodE(a, b), 6);
        Assert.Equal(5, ColorUtil.CIELabTodC(a, b), 6);
    }
}

public class AlgebraTests
{
    [Fact]
    public void SolveFindsTheLeastSquaresFit()
    {
        // y = 2 + 3x, with noise that cancels in pairs.
        double[,] A = new double[6, 2];
        double[] b = new double[6];
        for (int i = 0; i < 6; i++)
        {
            A[i, 0] = 1;
            A[i, 1] = i;
            b[i] = 2 + 3 * i + (i % 2 == 0 ? 0.5 : -0.5);
        }
        double[] x = new double[2];
        Algebra.Solve(A, x, b);
        // The alternating noise correlates with x: its own fit has slope −1.5/17.5 ≈ −0.0857 about
        // the mean x of 2.5, giving 3 − 0.0857 for the slope and 2 + 0.2143 for the intercept.
        Assert.Equal(2.2142857, x[0], 6);
        Assert.Equal(2.9142857, x[1], 6);
    }

    [Fact]
    public void SolveNonLinearEndsWithTheBestVertexInRowZero()
    {
        double[,] simplex = { { 0, 0 }, { 1, 0 }, { 0, 1 } };
        double[] errors = new double[3];
        Algebra.SolveNonLinear(simplex, errors, 5000, p => Math.Pow(p[0] - 3, 2) + 10 * Math.Pow(p[1] + 1, 2) + 2);
        // The quadratic has its minimum of 2 at (3, −1); the final sort puts that vertex in row 0.
        Assert.Equal(3, simplex[0, 0], 3);
        Assert.Equal(-1, simplex[0, 1], 3);
        Assert.Equal(2, errors[0], 6);
    }
}
