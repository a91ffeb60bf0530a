using System;

namespace Brirero.ImageProcessing
{
	/// <summary>
	/// Static class with some histogram operations
	/// </summary>
    public class Histogram
    {
		/// <summary>
		/// Determine a cumulative sum of the elements in a intensity histogram
		/// </summary>
		/// <param name="histo">the histogram</param>
		/// <param name="index">the index until the sum must be taken</param>
		/// <returns>Sum of intensities until index</returns>
		public static int[] CumulativeSum(int[][] histo, int[] index)
		{
			// Each row of histo is summed up to its own entry in index, so index must have at
			// least as many entries as histo has rows.
			int[] g=new int[histo.Length]; 

			for(int i=0;i<histo.Length;i++)
			{
				g[i]=CumulativeSum(histo[i],index[i]);
			}

			return g;
		}
		/// <summary>
		/// Determine a cumulative sum of the elements in a histogram
		/// </summary>
		/// <param name="histo">the histogram</param>
		/// <param name="index">the index until the sum must be taken</param>
		/// <returns>Sum of elements until index</returns>
		public static int CumulativeSum(int[] histo, int index)
		{
			int s=0;

			// The bound is inclusive, so index 0 returns histo[0]. A negative index returns 0, and
			// an index past the end throws.
			for(int i=0;i<=index;i++)
			{
				s=s+histo[i];
			}

			return s;
		}
		/// <summary>
		/// Find an index where the cumulative sum of an integer array is equal to a value.
		/// </summary>
		/// <param name="histo">The integer array</param>
		/// <param name="sum">The cumulative sum value</param>
		/// <returns>Index where cumulative sum reaches the sum value</returns>
		public static int FindCumulativeSumIndex(int[] histo, int sum)
		{
			int i=0;
			int s=0;

			// The loop always adds at least the first bin, so a sum of zero or less still returns
			// 0.
			do
			{
				s=s+histo[i];
				i++;
			}while(s<sum && i<256);

			// i was incremented past the bin that reached the sum. With bins {2,3,5} and sum 4,
			// the loop stops at i=2 and 1 is returned.
			return i-1;
		}
		/// <summary>
		/// Find an index where the cumulative sum of a histogram is equal to the sum
		/// </summary>
		/// <param name="histo">the histogram</param>
		/// <param name="sum">the cumulative sum value</param>
		/// <returns>Index where cumulative sum reaches the sum value</returns>
		public static int[] FindCumulativeSumIndex(int[][] histo, int[] sum)
		{
			int[] g=new int[histo.Length];
			for(int i=0;i<histo.Length;i++)
			{
				g[i]=FindCumulativeSumIndex(histo[i],sum[i]);
			}
			return g;
		}
		/// <summary>
		/// Smooth an image histogram
		/// </summary>
		/// <param name="histo">The histogram</param>
		/// <param name="windowSize">The smoothing window size</param>
		public static void Smooth(int[][] histo,int windowSize)
		{
			for(int i=0;i<histo.Length;i++)
			{
				Smooth(histo[i],windowSize);
			}
		}
		/// <summary>
		/// Smooth a histogram
		/// </summary>
		/// <param name="histo">The histogram</param>
		/// <param name="windowSize">The smoothing window size</param>
		public static void Smooth(int[] histo,int windowSize)
		{			
			int j1,j2;
			// Odd window sizes give a centred window. An even size acts like the next odd size,
			// and 0 or 1 leaves values unchanged.
			int window2=windowSize/2;
			int s;
			int[] original=(int[])histo.Clone();
			
			for(int i=0;i<histo.Length;i++)
			{
				// The window is clipped at both ends, so edge bins average over fewer bins rather
				// than reading outside the array.
				j1=Math.Max(0,i-window2);
				j2=Math.Min(histo.Length-1,i+window2);
				s=0;
				for(int j=j1;j<=j2;j++)
				{
					s=s+original[j];
				}
				// Integer division truncates. With window 3 and bins {1,2,2}, the middle bin
				// becomes 5/3 = 1.
				histo[i]=s/(j2-j1+1);
			}
		}	
	}
}
