using System;
using System.Drawing;

namespace Brirero.ImageProcessing
{
	/// <summary>
	/// Colour conversions between gamma encoded sRGB (bytes 0..255), linear RGB (0..1) and
	/// CIE L*a*b* (D65 white, L* 0..100).
	/// </summary>
	public class ColorUtil
	{
		// D65 reference white.
		const double Xn = 0.95047, Yn = 1.0, Zn = 1.08883;
		// Size of the linear to gamma LUT; 256 linear steps would be too coarse in the darks.
		const int GammaLUTSize = 4096;
		// Size of the CIE f(t) LUT over t in 0..1.
		const int FLUTSize = 16384;

		#region gamma
		/// <summary>Linear 0..1 to gamma encoded 0..1 (sRGB transfer function).</summary>
		public static double GammaCorrection(double v)
		{
			return v <= 0.0031308 ? 12.92 * v : 1.055 * Math.Pow(v, 1 / 2.4) - 0.055;
		}

		/// <summary>Gamma encoded 0..1 to linear 0..1.</summary>
		public static double InverseGammaCorrection(double v)
		{
			return v <= 0.04045 ? v / 12.92 : Math.Pow((v + 0.055) / 1.055, 2.4);
		}

		/// <summary>256 entries: gamma encoded byte to linear 0..1.</summary>
		public static double[] GetInverseGammaLUT()
		{
			double[] lut = new double[256];
			for (int i = 0; i < 256; i++)
				lut[i] = InverseGammaCorrection(i / 255.0);
			return lut;
		}

		/// <summary>Linear 0..1, in GammaLUTSize steps, to gamma encoded byte.</summary>
		public static int[] GetGammaLUT()
		{
			int[] lut = new int[GammaLUTSize];
			for (int i = 0; i < GammaLUTSize; i++)
				lut[i] = ToByte(GammaCorrection((double)i / (GammaLUTSize - 1)));
			return lut;
		}

		public static void GammaRGBToRGB(int[] gammaRGB, double[] rgb, double[] invGammaLut)
		{
			for (int k = 0; k < 3; k++)
				rgb[k] = invGammaLut[gammaRGB[k]];
		}

		public static void GammaRGBToRGB(int[] gammaRGB, double[] rgb)
		{
			for (int k = 0; k < 3; k++)
				rgb[k] = InverseGammaCorrection(gammaRGB[k] / 255.0);
		}

		public static void GammaRGBToRGB(double[] gammaRGB, double[] rgb)
		{
			for (int k = 0; k < 3; k++)
				rgb[k] = InverseGammaCorrection(gammaRGB[k] / 255.0);
		}

		/// <summary>Linear RGB to gamma encoded bytes; values outside 0..1 are clamped.</summary>
		public static void RGBToGammaRGB(double[] rgb, int[] gammaRGB)
		{
			for (int k = 0; k < 3; k++)
				gammaRGB[k] = ToByte(GammaCorrection(Clamp(rgb[k])));
		}

		public static void RGBToGammaRGB(double[] rgb, int[] gammaRGB, int[] gammaLut)
		{
			for (int k = 0; k < 3; k++)
				gammaRGB[k] = gammaLut[(int)Math.Round(Clamp(rgb[k]) * (gammaLut.Length - 1))];
		}

		/// <summary>Per channel lookup: rgb[c] = lut[c, gammaRGB[c]].</summary>
		public static void RGBToLUTRGB(int[] gammaRGB, double[] rgb, double[,] lut)
		{
			for (int k = 0; k < 3; k++)
				rgb[k] = lut[k, gammaRGB[k]];
		}

		/// <summary>
		/// Polynomial colour transform: sRGB[i] is the sum over k of transform[i, k] times term k
		/// of (r, g, b, 1, r², g², b², rg, rb, gb), using as many terms as transform has columns.
		/// </summary>
		public static void RGBTosRGB(double[] rgb, double[] sRGB, double[,] transform)
		{
			double r = rgb[0], g = rgb[1], b = rgb[2];
			double[] terms = { r, g, b, 1, r * r, g * g, b * b, r * g, r * b, g * b };
			for (int i = 0; i < 3; i++)
			{
				sRGB[i] = 0;
				for (int k = 0; k < transform.GetLength(1) && k < terms.Length; k++)
					sRGB[i] += transform[i, k] * terms[k];
			}
		}
		#endregion

		#region CIE Lab
		static double F(double t)
		{
			return t > 216.0 / 24389 ? Math.Pow(t, 1.0 / 3) : t * 841.0 / 108 + 4.0 / 29;
		}

		static double InverseF(double f)
		{
			return f > 6.0 / 29 ? f * f * f : (f - 4.0 / 29) * 108 / 841;
		}

		static double Luminance(double[] rgb)
		{
			return 0.2126729 * rgb[0] + 0.7151522 * rgb[1] + 0.0721750 * rgb[2];
		}

		static void XYZToLab(double x, double y, double z, double[] lab)
		{
			double fy = F(y / Yn);
			lab[0] = 116 * fy - 16;
			lab[1] = 500 * (F(x / Xn) - fy);
			lab[2] = 200 * (fy - F(z / Zn));
		}

		/// <summary>Linear RGB to CIE Lab.</summary>
		public static void sRGBToCIELab(double[] rgb, double[] lab)
		{
			XYZToLab(0.4124564 * rgb[0] + 0.3575761 * rgb[1] + 0.1804375 * rgb[2],
				Luminance(rgb),
				0.0193339 * rgb[0] + 0.1191920 * rgb[1] + 0.9503041 * rgb[2], lab);
		}

		/// <summary>CIE Lab to linear RGB (not clamped).</summary>
		public static void CIELabTosRGB(double[] lab, double[] rgb)
		{
			double fy = (lab[0] + 16) / 116;
			double x = Xn * InverseF(fy + lab[1] / 500);
			double y = Yn * InverseF(fy);
			double z = Zn * InverseF(fy - lab[2] / 200);
			rgb[0] = 3.2404542 * x - 1.5371385 * y - 0.4985314 * z;
			rgb[1] = -0.9692660 * x + 1.8760108 * y + 0.0415560 * z;
			rgb[2] = 0.0556434 * x - 0.2040259 * y + 1.0572252 * z;
		}

		public static void GammasRGBToCIELab(int[] gammaRGB, double[] lab)
		{
			double[] rgb = new double[3];
			GammaRGBToRGB(gammaRGB, rgb);
			sRGBToCIELab(rgb, lab);
		}

		public static void GammasRGBToCIELab(double[] gammaRGB, double[] lab)
		{
			double[] rgb = new double[3];
			GammaRGBToRGB(gammaRGB, rgb);
			sRGBToCIELab(rgb, lab);
		}

		/// <summary>Table of CIE f(t) for t in 0..1, used with linear interpolation.</summary>
		public static double[] GetCIEfLUT()
		{
			double[] lut = new double[FLUTSize + 1];
			for (int i = 0; i <= FLUTSize; i++)
				lut[i] = F((double)i / FLUTSize);
			return lut;
		}

		static double F(double t, double[] fLut)
		{
			if (t >= 1)
				return F(t);
			double p = Math.Max(t, 0) * FLUTSize;
			int i = (int)p;
			return fLut[i] + (p - i) * (fLut[i + 1] - fLut[i]);
		}

		/// <summary>Fast path of GammasRGBToCIELab with the LUTs of GetInverseGammaLUT and GetCIEfLUT.</summary>
		public static void GammasRGBToCIELab(int[] gammaRGB, double[] lab, double[] invGammaLut, double[] fLut)
		{
			double r = invGammaLut[gammaRGB[0]], g = invGammaLut[gammaRGB[1]], b = invGammaLut[gammaRGB[2]];
			double fy = F(0.2126729 * r + 0.7151522 * g + 0.0721750 * b, fLut);
			lab[0] = 116 * fy - 16;
			lab[1] = 500 * (F((0.4124564 * r + 0.3575761 * g + 0.1804375 * b) / Xn, fLut) - fy);
			lab[2] = 200 * (fy - F((0.0193339 * r + 0.1191920 * g + 0.9503041 * b) / Zn, fLut));
		}

		public static void CIELabToGammasRGB(double[] lab, int[] gammaRGB)
		{
			double[] rgb = new double[3];
			CIELabTosRGB(lab, rgb);
			RGBToGammaRGB(rgb, gammaRGB);
		}

		/// <summary>An opaque colour, clamped into the sRGB gamut.</summary>
		public static Color CIELabToColor(double[] lab)
		{
			int[] g = new int[3];
			CIELabToGammasRGB(lab, g);
			return Color.FromArgb(g[0], g[1], g[2]);
		}

		/// <summary>CIE luminance Y times 100.</summary>
		public static double GammaRGBToCIELuminance(int[] gammaRGB)
		{
			double[] rgb = new double[3];
			GammaRGBToRGB(gammaRGB, rgb);
			return 100 * Luminance(rgb);
		}

		/// <summary>CIE lightness L* 0..100.</summary>
		public static double GammaRGBToCIELightness(int[] gammaRGB)
		{
			double[] rgb = new double[3];
			GammaRGBToRGB(gammaRGB, rgb);
			return 116 * F(Luminance(rgb) / Yn) - 16;
		}

		/// <summary>Colour difference ΔE*ab (Euclidean in Lab).</summary>
		public static double CIELabTodE(double[] lab1, double[] lab2)
		{
			double dL = lab1[0] - lab2[0];
			return Math.Sqrt(dL * dL + Math.Pow(CIELabTodC(lab1, lab2), 2));
		}

		/// <summary>Distance in the a*b* plane, ignoring L*.</summary>
		public static double CIELabTodC(double[] lab1, double[] lab2)
		{
			double da = lab1[1] - lab2[1], db = lab1[2] - lab2[2];
			return Math.Sqrt(da * da + db * db);
		}
		#endregion

		static double Clamp(double v)
		{
			return v < 0 ? 0 : (v > 1 ? 1 : v);
		}

		static int ToByte(double v)
		{
			return (int)Math.Round(255 * Clamp(v));
		}
	}
}
