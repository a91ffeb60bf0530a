using System;

namespace Brirero.ImageProcessing
{
	/// <summary>
	/// Matrix helpers, a least squares solver and a Nelder-Mead minimiser.
	/// </summary>
	public class Algebra
	{
		/// <summary>The function minimised by SolveNonLinear, for one parameter vector.</summary>
		public delegate double SolveNonLinearError(double[] par);

		/// <summary>result = s * m; result may be m itself.</summary>
		public static void Multiply(double[,] m, double s, double[,] result)
		{
			for (int i = 0; i < m.GetLength(0); i++)
				for (int j = 0; j < m.GetLength(1); j++)
					result[i, j] = s * m[i, j];
		}

		public static void SetMatrixRow(double[,] m, double[] row, int i)
		{
			for (int j = 0; j < row.Length; j++)
				m[i, j] = row[j];
		}

		public static void GetMatrixRow(double[,] m, double[] row, int i)
		{
			for (int j = 0; j < row.Length; j++)
				row[j] = m[i, j];
		}

		/// <summary>Dot product.</summary>
		public static double Product(double[] a, double[] b)
		{
			double sum = 0;
			for (int i = 0; i < a.Length; i++)
				sum += a[i] * b[i];
			return sum;
		}

		/// <summary>Row-major flattening: element [i, j] goes to i * columns + j.</summary>
		public static double[] MatrixToVector(double[,] m)
		{
			int cols = m.GetLength(1);
			double[] v = new double[m.Length];
			for (int i = 0; i < m.GetLength(0); i++)
				for (int j = 0; j < cols; j++)
					v[i * cols + j] = m[i, j];
			return v;
		}

		/// <summary>
		/// Least squares solution x of A x = b (A has at least as many rows as columns), by
		/// Householder QR. A is left unchanged; b is overwritten.
		/// </summary>
		public static void Solve(double[,] A, double[] x, double[] b)
		{
			int m = A.GetLength(0), n = A.GetLength(1);
			double[,] a = (double[,])A.Clone();

			for (int k = 0; k < n; k++)
			{
				double norm = 0;
				for (int i = k; i < m; i++)
					norm += a[i, k] * a[i, k];
				norm = Math.Sqrt(norm);
				double alpha = a[k, k] > 0 ? -norm : norm;
				// v = column k below the diagonal minus alpha e_k; v'v = 2 norm (norm + |a_kk|).
				a[k, k] -= alpha;
				double vv = 2 * norm * (norm + Math.Abs(a[k, k] + alpha));
				for (int j = k + 1; j < n; j++)
				{
					double s = 0;
					for (int i = k; i < m; i++)
						s += a[i, k] * a[i, j];
					s = 2 * s / vv;
					for (int i = k; i < m; i++)
						a[i, j] -= s * a[i, k];
				}
				double t = 0;
				for (int i = k; i < m; i++)
					t += a[i, k] * b[i];
				t = 2 * t / vv;
				for (int i = k; i < m; i++)
					b[i] -= t * a[i, k];
				a[k, k] = alpha;
			}
			for (int k = n - 1; k >= 0; k--)
			{
				double s = b[k];
				for (int j = k + 1; j < n; j++)
					s -= a[k, j] * x[j];
				x[k] = s / a[k, k];
			}
		}

		/// <summary>
		/// Nelder-Mead minimisation of f. The simplex has n + 1 rows of n parameters and is
		/// updated in place; errors gets the value of f at each row. On return the rows are
		/// ordered from best to worst, so row 0 holds the best parameters found.
		/// </summary>
		public static void SolveNonLinear(double[,] simplex, double[] errors, int maxIter, SolveNonLinearError f)
		{
			int rows = simplex.GetLength(0), n = simplex.GetLength(1);
			double[] row = new double[n];
			for (int i = 0; i < rows; i++)
			{
				GetMatrixRow(simplex, row, i);
				errors[i] = f(row);
			}

			double[] centroid = new double[n], reflected = new double[n], trial = new double[n];
			for (int iter = 0; iter < maxIter; iter++)
			{
				Sort(simplex, errors);
				int worst = rows - 1;
				if (Math.Abs(errors[worst] - errors[0]) <= 1e-12 * (Math.Abs(errors[worst]) + Math.Abs(errors[0])) + 1e-300)
					break;

				for (int j = 0; j < n; j++)
				{
					centroid[j] = 0;
					for (int i = 0; i < worst; i++)
						centroid[j] += simplex[i, j] / worst;
				}
				double fr = Move(simplex, worst, centroid, -1, reflected, f);
				if (fr < errors[0])
				{
					double fe = Move(simplex, worst, centroid, -2, trial, f);
					if (fe < fr)
						Replace(simplex, errors, worst, trial, fe);
					else
						Replace(simplex, errors, worst, reflected, fr);
				}
				else if (fr < errors[worst - 1])
				{
					Replace(simplex, errors, worst, reflected, fr);
				}
				else
				{
					double fc = Move(simplex, worst, centroid, fr < errors[worst] ? -0.5 : 0.5, trial, f);
					if (fc < Math.Min(fr, errors[worst]))
						Replace(simplex, errors, worst, trial, fc);
					else
					{
						// Shrink every vertex towards the best one.
						for (int i = 1; i < rows; i++)
						{
							for (int j = 0; j < n; j++)
								simplex[i, j] = simplex[0, j] + 0.5 * (simplex[i, j] - simplex[0, j]);
							GetMatrixRow(simplex, row, i);
							errors[i] = f(row);
						}
					}
				}
			}
			Sort(simplex, errors);
		}

		// point = centroid + c (vertex - centroid); returns f(point).
		static double Move(double[,] simplex, int vertex, double[] centroid, double c, double[] point, SolveNonLinearError f)
		{
			for (int j = 0; j < point.Length; j++)
				point[j] = centroid[j] + c * (simplex[vertex, j] - centroid[j]);
			return f(point);
		}

		static void Replace(double[,] simplex, double[] errors, int i, double[] point, double error)
		{
			SetMatrixRow(simplex, point, i);
			errors[i] = error;
		}

		// Insertion sort of the rows by ascending error.
		static void Sort(double[,] simplex, double[] errors)
		{
			int n = simplex.GetLength(1);
			for (int i = 1; i < errors.Length; i++)
				for (int k = i; k > 0 && errors[k] < errors[k - 1]; k--)
				{
					double e = errors[k]; errors[k] = errors[k - 1]; errors[k - 1] = e;
					for (int j = 0; j < n; j++)
					{
						double v = simplex[k, j]; simplex[k, j] = simplex[k - 1, j]; simplex[k - 1, j] = v;
					}
				}
		}
	}
}
