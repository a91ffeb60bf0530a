/*
 * Segments colour images in three ways: a cellular-automaton label spread over an 8-bit mask
 * driven by neighbour colour similarity, nearest-mean labelling of pixels against CIELab cluster
 * centres, and clustering of a quantised CIELab colour histogram into labelled regions that are
 * then mapped back onto the image's pixels. The histogram path runs in order: CIELabDensityMap
 * counts pixels per Lab voxel, DensityToColorClusterMap (or the older flood-fill variant) turns
 * that grid into a cluster label grid, and ColorTo8BitPixelClusterMap or ColorToPixelClusterMap
 * looks each pixel's voxel up in it. Every stage must use the same fVoxelSize, because
 * CIELabToVoxelIndices is what ties pixels to grid cells. GrowCut and Label work directly on
 * locked bitmap memory through unsafe pointers and release their locks before returning.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Imaging;

namespace Brirero.ImageProcessing {

	public class Clustering {
		
		/// <summary>
		/// Repeats synchronous passes where each visited pixel whose strength is below 255 may take
		/// the label of a labelled 8-neighbour whose colour-weighted strength beats its own. New
		/// values go to temp buffers and are copied back after each pass, so every pass reads only
		/// the previous pass's state. Returns true when the loop stopped because nothing changed,
		/// and false when maxSeconds ran out first. mask and strength are locked with the RGB
		/// image's rectangle as 8-bit images, so both must be at least that size.
		/// </summary>
		public static unsafe bool GrowCut(Bitmap RGBImage, Bitmap mask, Bitmap strength, Bitmap boundingMask, bool useFastStopCriterion, bool useCIELab, int maxSeconds) {
			DateTime aStart = DateTime.Now;
			TimeSpan aDiff;

			Rectangle wholeImage = new Rectangle(0, 0, RGBImage.Width, RGBImage.Height);
			
			// Prepare the image for fast access:
			BitmapData aMaskImage = mask.LockBits(wholeImage, ImageLockMode.ReadWrite, 
				PixelFormat.Format8bppIndexed);
			// mask, strength and the two temp bitmaps are all 8bpp and the same width, so they
			// share one stride (aStride below).
			byte* aMask = (byte*) aMaskImage.Scan0.ToPointer();
			BitmapData aStrengthImage = strength.LockBits(wholeImage, ImageLockMode.ReadWrite, 
				PixelFormat.Format8bppIndexed);
			byte* aStrength = (byte*) aStrengthImage.Scan0.ToPointer();
			
			BitmapData aRGBImage = RGBImage.LockBits(wholeImage, ImageLockMode.ReadWrite, 
				PixelFormat.Format24bppRgb);
			byte* aRGB = (byte*) aRGBImage.Scan0.ToPointer();
			
			//Make a temp bitmap.
			Bitmap maskTemp = new Bitmap(RGBImage.Width, RGBImage.Height, PixelFormat.Format8bppIndexed);
			BitmapData aTempImage = maskTemp.LockBits(wholeImage, ImageLockMode.ReadWrite, PixelFormat.Format8bppIndexed);
			byte* aTemp = (byte*) aTempImage.Scan0.ToPointer();

			//Make the strengthtempbitmap.
			Bitmap strengthTemp = new Bitmap(RGBImage.Width, RGBImage.Height, PixelFormat.Format8bppIndexed);
			BitmapData aStrengthTempImage = strengthTemp.LockBits(wholeImage, ImageLockMode.ReadWrite, PixelFormat.Format8bppIndexed);
			byte* aStrengthTemp = (byte*) aStrengthTempImage.Scan0.ToPointer();

			Rectangle aBounds = wholeImage;
			BitmapData aBoundsImage = null;

			// With a bounding mask only pixels inside its bounding rectangle whose mask bit is set
			// are visited; the rest of the image is left out of the passes.
			if (boundingMask!=null) {

				// Get the smallest rectangle inside the mask:
				aBounds = Image1.GetBounds(boundingMask);

				// Prepare the mask for fast access:
				aBoundsImage = boundingMask.LockBits(
					wholeImage,
					ImageLockMode.ReadOnly,
					PixelFormat.Format1bppIndexed);
			}

			// do Grow Cut iterations

			int aPixelsChanged=0;
			int aPixelsUpdated;
			int anIterationCounter=0;
			// Used for all four 8-bit buffers. The RGB buffer has its own stride because it has 3
			// bytes per pixel.
			int aStride = aMaskImage.Stride;

			// Get inverse gamma correction matrix and CIELab f-function matrix:
			double[] anInvertedGammaCorrection = ColorUtil.GetInverseGammaLUT();
			double[] aCIEfLUT = ColorUtil.GetCIEfLUT();

			// Pixels outside the bounding mask are never visited, so the temp buffers start as
			// copies and keep their labels and strengths when they are copied back.
			Image.CopyData(aMaskImage, aTempImage);
			Image.CopyData(aStrengthImage, aStrengthTempImage);

			// One pass over the bounds per iteration. aPixelsChanged counts label changes, and
			// aPixelsUpdated counts every strength take-over, even when the label stays the same.
			do {
				aPixelsChanged = 0;
				aPixelsUpdated=0;

				for (int aY=aBounds.Top; aY<aBounds.Bottom; aY++) {
					// Each row's pointers start at the left edge of the bounds and advance
					// together by one pixel (three bytes for RGB), including for pixels that the
					// bounding mask skips.
					byte* aCenter = (byte*) aMask + (aY*aStride) + aBounds.Left;
					byte* aCenterTemp = (byte*) aTemp + (aY*aStride) + aBounds.Left;
					byte* aCenterStrength = (byte*) aStrength + (aY*aStride) + aBounds.Left;
					byte* aCenterStrengthTemp = (byte*) aStrengthTemp + (aY*aStride) + aBounds.Left;
					byte* aRGBcenter = (byte*) aRGB+(aY*aRGBImage.Stride)+(aBounds.Left*3);
					
					for (int aX=aBounds.Left; aX<aBounds.Right; aX++) {
						if ((boundingMask==null) ||
							((boundingMask!=null) && Image1.GetPixel(aBoundsImage, aX, aY))) {

							// Start by copying self
							*aCenterTemp = *aCenter;
							*aCenterStrengthTemp = *aCenterStrength;

							int [] aColor = new int[3];
							double[] aCenterColor = new double[3];
							// The centre colour is read as integer RGB; in CIELab mode it is also
							// converted into aCenterColor, and each neighbour is then compared in
							// Lab instead of in RGB.
							Image24.GetPixel(aRGBcenter, aColor);
							if (useCIELab) {
								ColorUtil.GammasRGBToCIELab(aColor, aCenterColor, anInvertedGammaCorrection, aCIEfLUT);
							}

							// The comparison uses the strength this pixel had at the start of the
							// pass, even after the self-copy just above.
							int aStrengthBefore = *aCenterStrengthTemp;
							// A pixel at full strength 255 can never be beaten, since neighbour
							// strengths are scaled by a factor of at most 1, so it is not scanned.
							if (*aCenterStrengthTemp < 255) {
								int aXStart = -1, aXEnd = 1, aYStart = -1, aYEnd = 1;
								bool aStolen=false;
								// Offsets are clipped at the image edges, not at the bounds, so
								// pixels on the edge of the bounds still read neighbours outside
								// them.
								if (aX==0) { aXStart = 0; }
								if (aY==0) { aYStart = 0; }
								if (aX==RGBImage.Width-1) { aXEnd = 0;}
								if (aY==RGBImage.Height-1) { aYEnd = 0;}
							
								// Now try to steal from a stronger neighbor 
								// but only if neighbor is not unlabelled
								for (int aXOff=aXStart; aXOff<=aXEnd; aXOff++) {
									for (int aYOff=aYStart; aYOff<=aYEnd; aYOff++) {
										// The offset (0,0) is included. There the distance is 0,
										// the factor is 1 and the result equals the pixel's own
										// strength, which never exceeds it.
										int aOffset = aXOff + aYOff*aStride;
										byte* aCenterNeighbor = aCenter + aXOff + aYOff*aStride;

										// Label 0 means unlabelled; such neighbours never pass
										// their (empty) label on.
										if (*aCenterNeighbor>0) {
											double[] aNeighborColor = new double[3];
											int[] aP = new int[3];
											Image24.GetPixel(aRGBcenter+aXOff*3+aYOff*aRGBImage.Stride, aP);
											if (useCIELab) {
												ColorUtil.GammasRGBToCIELab(aP, aNeighborColor, anInvertedGammaCorrection, aCIEfLUT);
												// Strength offered = (1 - dE/100) * neighbour
												// strength. For example dE 10 with neighbour
												// strength 200 gives 0.9*200 = 180, which takes over
												// if the pixel's strength was below 180. A dE of 100
												// or more gives zero or less and never takes over.
												int aNeighborNewStrength = (int) Math.Round((1-
													ColorUtil.CIELabTodE(aCenterColor, aNeighborColor)/100)**(aCenterStrength+aOffset)
													);
												if (aNeighborNewStrength> aStrengthBefore) {
													if (*aCenterTemp != *(aCenter+aOffset)) {
														*aCenterTemp = *(aCenter+aOffset);
														aPixelsChanged++;
													}
													*aCenterStrengthTemp = (byte) aNeighborNewStrength;
													aPixelsUpdated++;
													aStolen = true;
													// The first qualifying neighbour in scan order
													// (column by column, top to bottom) wins, not the
													// strongest one.
													break;
												}
											} else {
												double aRGBSInColorDistance = Math.Sqrt(
													Math.Pow(aP[0]-aColor[0],2)+
													Math.Pow(aP[1]-aColor[1],2)+
													Math.Pow(aP[2]-aColor[2],2));
												// The RGB distance is normalised by the largest
												// possible distance, sqrt(3*255^2) ≈ 441.7. For
												// example a distance of 44.2 gives a factor of 0.9,
												// so neighbour strength 100 offers 90.
												int aNeighborNewStrength = (int) Math.Round((1-aRGBSInColorDistance/(Math.Sqrt(3*Math.Pow(255,2)))) *(*(aCenterStrength+aOffset)));
												if (aNeighborNewStrength> aStrengthBefore) {
													if (*aCenterTemp != *(aCenter+aOffset)) {
														*aCenterTemp = *(aCenter+aOffset);
														aPixelsChanged++;
													}
													*aCenterStrengthTemp = (byte) aNeighborNewStrength;
													aPixelsUpdated++;
													aStolen = true;
													break;
												}
											}
 										}
									}
									// The inner break only leaves the row loop; this one leaves
									// the column loop too, so at most one take-over happens per
									// pixel and pass.
									if (aStolen) break;
								}
							}
						}
						// Advance:
						aCenter++;
						aCenterTemp++;
						aCenterStrength++;
						aCenterStrengthTemp++;
						aRGBcenter+=3;
					}
				}
				// Change "current" to "temp":
				Image.CopyData(aTempImage, aMaskImage);
				Image.CopyData(aStrengthTempImage, aStrengthImage);
				
				anIterationCounter++;
				// Time is checked only after a full pass, so the run can go past maxSeconds by up
				// to one pass.
				aDiff = DateTime.Now - aStart;
			} while (((!useFastStopCriterion && aPixelsUpdated>0)
						|| (useFastStopCriterion && aPixelsChanged>0))
						&& (aDiff.TotalSeconds<maxSeconds));

			RGBImage.UnlockBits(aRGBImage);
			mask.UnlockBits(aMaskImage);
			maskTemp.UnlockBits(aTempImage);
			strengthTemp.UnlockBits(aStrengthTempImage);
			strength.UnlockBits(aStrengthImage);
			if (boundingMask!=null) boundingMask.UnlockBits(aBoundsImage);
			strengthTemp.Dispose();
			maskTemp.Dispose();

			// Without the fast criterion the loop only ends on its own when no strength changed.
			// With it, the loop can end while strengths still change but labels do not, and that
			// also counts as converged.
			if ((aPixelsUpdated==0) || (useFastStopCriterion && aPixelsChanged==0)) {
				return true;
			} else {
				return false;
			}
		}

		/// <summary>
		/// Assigns each pixel in the region to the nearest cluster centre within sMaxDE, using
		/// CIELab ΔE or, without luminance, the chroma distance. It writes colorLabels[j]+1 into
		/// oMask and then rebuilds oMask's palette from the centres. When sUpdateFraction &gt; 0
		/// the centres in sColorLab are first moved, in place, toward randomly sampled pixel
		/// colours, so the caller's arrays change.
		/// </summary>
		public static unsafe void Label(double[][] sColorLab, 
										double[][] sMaskLab, 
										int[] colorLabels,
										int opacity, 
										Bitmap oBitmap, 
										Bitmap oMask, 
										Region oRgn,
										double sMaxDE,
										bool bUseLuminance,
										double sUpdateFraction) {
			Rectangle aBounds = Regions.GetBounds(oBitmap, oRgn);
			// The whole images are locked (libgdiplus writes an 8-bit sub-rectangle lock back at
			// the wrong place), and the pointers start at the bounds.
			Rectangle aWhole = new Rectangle(0, 0, oBitmap.Width, oBitmap.Height);
			BitmapData aInputImageData = oBitmap.LockBits(aWhole, ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);
			BitmapData aOutputImageData = oMask.LockBits(aWhole, ImageLockMode.ReadWrite, PixelFormat.Format8bppIndexed);
			// Byte addresses of the top-left pixel of the bounds inside each locked whole-image
			// buffer; rows below are reached by adding multiples of the stride.
			long anInputImageData = aInputImageData.Scan0.ToInt64()+aBounds.Y*aInputImageData.Stride+aBounds.X*3;
			long anOutputImageData = aOutputImageData.Scan0.ToInt64()+aBounds.Y*aOutputImageData.Stride+aBounds.X;
			ColorPalette aPalette = oMask.Palette;
			byte aNearestMean=0;
			int aClusters = sColorLab.GetLength(0);
			// Number of palette colours to set: the mask colours if given, otherwise one per
			// cluster centre.
			int aColors = sMaskLab!=null ? sMaskLab.GetLength(0) : sColorLab.GetLength(0);
			int[] aColorsInCluster = new int[3];
			int[] aPixelsInCluster = new int[256];
			// Get inverse gamma correction matrix and CIELab f-function matrix:
			double[] anInvertedGammaCorrection = ColorUtil.GetInverseGammaLUT();
			double[] aCIEfLUT = ColorUtil.GetCIEfLUT();

			// Online centre update: it draws Width*Height random positions in the bounds (with
			// repeats possible) and moves the nearest centre within sMaxDE a fraction of the way
			// toward each sampled colour.
			if (sUpdateFraction>0) {
				// Update current labels.
				int aPixels = aBounds.Width*aBounds.Height;
				Random aRandom = new Random();
				double[] aColor = new double[3];
				for (int i=0; i<aPixels; i++) {
					int aXIndex = aRandom.Next(aBounds.Width);
					int aYIndex = aRandom.Next(aBounds.Height);
					// Samples outside the region are skipped and not replaced, so fewer updates
					// than drawn positions may happen.
					if (((oRgn!=null) && oRgn.IsVisible(aXIndex+aBounds.X, aYIndex+aBounds.Y)) ||
						(oRgn==null)) {
						byte* aInput = (byte*) (anInputImageData+(aYIndex*aInputImageData.Stride)+(aXIndex*3));
						Image24.GetPixel(aInput,aColorsInCluster);
						aInput+=3;
						ColorUtil.GammasRGBToCIELab(aColorsInCluster, aColor, anInvertedGammaCorrection, aCIEfLUT);
						double aMinimumDE = Double.MaxValue;
						aNearestMean=0;
						for (int j=0; j<aClusters; j++) {
							double[] aClusterMeanLab = sColorLab[j];
							double aDE;
							if (bUseLuminance) {
								aDE=ColorUtil.CIELabTodE(aColor, aClusterMeanLab);
							} else {
								aDE=ColorUtil.CIELabTodC(aColor, aClusterMeanLab);
							}
							// A centre must be both closer than sMaxDE and closer than every
							// earlier centre; on a tie the earlier centre keeps the pixel.
							if ((aDE<sMaxDE) && (aDE<aMinimumDE)) {
								aMinimumDE = aDE;
								// Stored as index+1 so that 0 can mean that no centre was close
								// enough.
								aNearestMean=(byte) (j+1); // Leave 0 as is.
							}
						}
						if (aNearestMean>0) {
							double[] aClusterMeanLab = sColorLab[aNearestMean-1];
							// Each channel moves by fraction * difference. For example a mean L of
							// 50, a pixel L of 60 and a fraction of 0.1 give a new mean L of 51.
							aClusterMeanLab[0]+=(aColor[0]-aClusterMeanLab[0])*sUpdateFraction;
							aClusterMeanLab[1]+=(aColor[1]-aClusterMeanLab[1])*sUpdateFraction;
							aClusterMeanLab[2]+=(aColor[2]-aClusterMeanLab[2])*sUpdateFraction;
						}
					}
				}
			}

			// Iterate all pixels in the region
			for (int aY=0; aY<aBounds.Height; aY++) {
				// Full labelling pass, row by row over the bounds, using the centres as they are
				// after any update.
				byte* aInput = (byte*) anInputImageData+(aY*aInputImageData.Stride);
				byte* anOutput = (byte*) anOutputImageData+(aY*aOutputImageData.Stride);
				for (int aX=0; aX<aBounds.Width; aX++) {
					if (((oRgn!=null) && oRgn.IsVisible(aX+aBounds.X, aY+aBounds.Y)) ||
						(oRgn==null)) {
						// Classify:
						Image24.GetPixel(aInput,aColorsInCluster);
						aInput+=3;
						double[] aColor = new double[3];
						ColorUtil.GammasRGBToCIELab(aColorsInCluster, aColor, anInvertedGammaCorrection, aCIEfLUT);
						double aMinimumDE = Double.MaxValue;
						aNearestMean=0;
						for (int j=0; j<aClusters; j++) {
							double[] aClusterMeanLab = sColorLab[j];
							double aDE;
							if (bUseLuminance) {
								aDE=ColorUtil.CIELabTodE(aColor, aClusterMeanLab);
							} else {
								aDE=ColorUtil.CIELabTodC(aColor, aClusterMeanLab);
							}
							if ((aDE<sMaxDE) && (aDE<aMinimumDE)) {
								aMinimumDE = aDE;
								// The output value comes from colorLabels, so several centres can
								// share one mask label. The +1 keeps 0 free for "none".
								aNearestMean=Image.ToByte(colorLabels[j]+1);
							}
						}
						aPixelsInCluster[aNearestMean]++;
						// Pixels with no centre within sMaxDE keep whatever value oMask already
						// held.
						if (aNearestMean>0) {
							*anOutput = aNearestMean;
						}
					} else {
						// Pixels outside the region still advance the 3-byte input pointer to stay
						// in step with aX.
						aInput+=3;
					}
					// The output advances for every pixel, in or out of the region, so it stays
					// aligned with the input.
					anOutput++;
				}
			}
			oBitmap.UnlockBits(aInputImageData);
			oMask.UnlockBits(aOutputImageData);
			// The palette is written only after the bitmaps are unlocked; entry j+1 gets centre
			// j's colour with the given alpha.
			for (int j=0; j<aColors; j++) {
				// Use mask centers when present
				double[] aColor;
				if (sMaskLab!=null) {
					aColor=sMaskLab[j];
				} else {
					// Otherwise use segmentation centers
					aColor=sColorLab[j];
				}
				aPalette.Entries[j+1]=Color.FromArgb(opacity, ColorUtil.CIELabToColor(aColor));
			}
			// Leave 0 as is:
			aPalette.Entries[0]=Color.Transparent;
			// All entries above the colours in use are transparent, so stray index values show
			// nothing.
			for (int j=aColors+1; j<256; j++) {
				aPalette.Entries[j]=Color.Transparent;
			}
			oMask.Palette = aPalette;
		}
	
		/// <summary>
		/// Initializes the image with color cluster numbers
		/// </summary>
		/// <param name="iDensityMap"></param>
		/// <param name="fVoxelSize"></param>
		/// <param name="fJoindE">Maximum color distance for joining a voxel to an existing cluster</param>
		/// <param name="iHighestLabel"></param>
		/// <returns></returns>
		public static short[,,] DensityToColorClusterMap(short[,,] iDensityMap, double fVoxelSize, double fJoindE, out int iHighestLabel){
			//Create from image:
			int i,j,k, iUpperBoundX, iUpperBoundY, iUpperBoundZ;
			// Upper bounds are inclusive indices, so each axis has bound+1 voxels.
			iUpperBoundX = iDensityMap.GetUpperBound(0); iUpperBoundY = iDensityMap.GetUpperBound(1); iUpperBoundZ = iDensityMap.GetUpperBound(2);

			// One percent of all voxels, used only as the starting capacity of the lists below.
			int aLatestCount=(iUpperBoundX+1)*(iUpperBoundY+1)*(iUpperBoundZ+1) / 100;
			int aVoxels = 0;
            // Build sorted density keyed voxel list
			ArrayList alDensity = new ArrayList(aLatestCount);
			ArrayList alPosition = new ArrayList(aLatestCount);
			ArrayList alDensityLevel = new ArrayList();
			aVoxels = 0;
			// Collects every voxel with a nonzero count, its position and the set of distinct
			// density values.
			for (i=0; i<=iUpperBoundX; i++)
				for (j=0; j<=iUpperBoundY; j++)
					for (k=0; k<=iUpperBoundZ; k++)
						if (iDensityMap[i,j,k]>0) {
							short[] p = new short[3]{(short)i,(short)j,(short)k};
							alPosition.Add(p);
							alDensity.Add(iDensityMap[i,j,k]);
							if (alDensityLevel.IndexOf(iDensityMap[i,j,k])==-1){
								alDensityLevel.Add(iDensityMap[i,j,k]);
							}
							aVoxels++;
						}
			short[] iDensities = (short[]) alDensity.ToArray(Type.GetType("System.Int16"));
			object[] aPositions = alPosition.ToArray();
			short[] iDensityLevels = (short[]) alDensityLevel.ToArray(Type.GetType("System.Int16"));
			// Sorts positions by density ascending, keeping each position paired with its density,
			// so all voxels of one density form a contiguous run.
			Array.Sort(iDensities, aPositions);
			Array.Sort(iDensityLevels);
			// Densities are processed from highest to lowest, so clusters seed at density peaks
			// and grow downward.
			Array.Reverse(iDensityLevels);

			// Cluster starting at highest voxel
			short[,,] iClusterMap = new short[iUpperBoundX+1,iUpperBoundY+1,iUpperBoundZ+1];
			ArrayList alClusters = new ArrayList();
			foreach(short aLevel in iDensityLevels){
				int aChanges;
				// Before new seeds are placed at this level, the existing clusters grow into every
				// border voxel whose density reaches the level, until none of them changes.
				do{
					aChanges=0;
					foreach (Cluster aCluster in alClusters){
                        aChanges+=ExtendCluster(aCluster, iClusterMap, iDensityMap, aLevel);
					}
				}while (aChanges>0);
				// Start and end of the run of voxels with exactly this density in the sorted
				// arrays.
				int aLowerBoundX = Array.IndexOf(iDensities,aLevel);
				int aUpperBoundX = Array.LastIndexOf(iDensities,aLevel);
				for(int aCounter = aLowerBoundX; aCounter<=aUpperBoundX;aCounter++){
					short[] p = (short[]) aPositions.GetValue(aCounter);
					i=p[0]; j=p[1]; k=p[2];
					// Voxels already taken by a cluster while growing are skipped; only voxels
					// still free can join or seed a cluster.
					if (iClusterMap[i,j,k]==0){
                        Cluster oMatchCluster;
						if (fJoindE>0){
							// See if this voxel fits one of the existing clusters:
							double[] sVoxelLab = new double[3];
							double[] sClusterLab = new double[3];

							// Starts at 1000, so any existing cluster closer than that becomes the
							// candidate.
							double fMinimumDistance = 1000;
							int iWinner=0;
							int nrOfClusters = alClusters.Count;
							VoxelIndicesToCIELab(i,j,k,fVoxelSize,sVoxelLab);
							for (int bi=0; bi<nrOfClusters; bi++){
							    Cluster o = (Cluster) alClusters[bi];
 							    // Compares against the Lab value of the lower corner of the
 							    // cluster's seed voxel, not a mean of its body.
 							    VoxelIndicesToCIELab(o.Center[0], o.Center[1], o.Center[2], fVoxelSize, sClusterLab);
							    double fDistance = ColorUtil.CIELabTodE(sVoxelLab, sClusterLab);
							    if (fDistance<fMinimumDistance){
								    iWinner=bi;
								    fMinimumDistance = fDistance;
							    }
							}

							// For example, with fJoindE 10 a free voxel 6 ΔE from the nearest seed
							// joins that cluster; at 12 ΔE it starts a new one.
							if (fMinimumDistance<fJoindE){
								// Add the voxel to the cluster
                                oMatchCluster = (Cluster) alClusters[iWinner];
								oMatchCluster.Body.Add(new short[]{(short)i,(short)j,(short)k});
								iClusterMap[i,j,k] = oMatchCluster.Label;
							}else{
								// Form a new Cluster
                                oMatchCluster = NewCluster(alClusters, iClusterMap, iDensityMap,i,j,k);
							}
						}else{
							// Form a new Cluster
                            oMatchCluster = NewCluster(alClusters, iClusterMap, iDensityMap,i,j,k);
						}
                        //Grow this cluster using the external border
                        do{}while (ExtendCluster(oMatchCluster, iClusterMap, iDensityMap, aLevel)>0);
					}
				}
			}

			// Labels run from 1 to the cluster count, so the count is the highest label used.
			iHighestLabel = alClusters.Count;
			return iClusterMap;
		}

		/// <summary>
		/// A struct, but its border and body lists are references, so copies (in the list, in
		/// foreach, or passed as arguments) share and update the same lists, while Label and Center
		/// are copied.
		/// </summary>
		public struct Cluster{
			public short Label;
			public short CenterDensity;
			public ArrayList ExteriorBorder;
			public ArrayList Body;
			public short[] Center;
		}

		public struct SimpleCluster{
			public byte Label;
			public double[] CenterLab;
			public double[] MaskLab;
		}


		/// <summary>
		/// Add a new cluster around a seed voxel
		/// </summary>
		/// <param name="alClusters"></param>
		/// <param name="iClusterMap"></param>
		/// <param name="iDensityMap"></param>
		/// <param name="iCurrent"></param>
		/// <param name="jCurrent"></param>
		/// <param name="kCurrent"></param>
		/// <returns></returns>
	    private static Cluster NewCluster(ArrayList alClusters, short[,,] iClusterMap, short[,,] iDensityMap, int iCurrent, int jCurrent, int kCurrent){
		    //Add a new cluster
			Cluster o = new Cluster();
			// Labels are assigned in creation order starting at 1; 0 in the cluster map means
			// unclaimed.
			o.Label = (short) (alClusters.Count+1);
			o.ExteriorBorder = new ArrayList();
			o.Body = new ArrayList();
			o.Center = new short[]{(short)iCurrent, (short)jCurrent, (short)kCurrent};
			o.CenterDensity = iDensityMap[iCurrent,jCurrent,kCurrent];
			iClusterMap[iCurrent,jCurrent,kCurrent]=o.Label;
			o.Body.Add(new short[]{(short)iCurrent,(short)jCurrent,(short)kCurrent});
			int iLowerBoundX, iUpperBoundX, iLowerBoundY, iUpperBoundY, iLowerBoundZ, iUpperBoundZ;
			// Neighbourhood limits are clipped to the grid so voxels on its faces don't index
			// outside it.
			iLowerBoundX = Math.Max(0, iCurrent-1);
			iUpperBoundX = Math.Min(iClusterMap.GetUpperBound(0), iCurrent+1);
			iLowerBoundY = Math.Max(0, jCurrent-1);
			iUpperBoundY = Math.Min(iClusterMap.GetUpperBound(1), jCurrent+1);
			iLowerBoundZ = Math.Max(0, kCurrent-1);
			iUpperBoundZ = Math.Min(iClusterMap.GetUpperBound(2), kCurrent+1);
			// The starting border is every free, nonzero voxel in the 3x3x3 block around the seed.
			for (int iNeighbour=iLowerBoundX; iNeighbour<=iUpperBoundX; iNeighbour++)
				for (int jNeighbour=iLowerBoundY; jNeighbour<=iUpperBoundY; jNeighbour++)
					for (int kNeighbour=iLowerBoundZ; kNeighbour<=iUpperBoundZ; kNeighbour++)
						if (iClusterMap[iNeighbour,jNeighbour,kNeighbour]==0)
							if (iDensityMap[iNeighbour,jNeighbour,kNeighbour]>0)
								o.ExteriorBorder.Add(new short[]{(short) iNeighbour, (short) jNeighbour, (short) kNeighbour});
			alClusters.Add(o);
		    return o;
	    }

		/// <summary>
		/// Expands the external border of the cluster if the voxels exceed a given density level
		/// 
		/// These voxels are added to the cluster. New external borders might be added as well.
		/// </summary>
		/// <param name="oCluster">the cluster to be expanded</param>
		/// <param name="iClusterMap"></param>
		/// <param name="iDensityMap"></param>
		/// <param name="iLevel">The density to be reached for expanding</param>
		/// <returns></returns>
		private static int ExtendCluster(Cluster oCluster, short[,,] iClusterMap, short[,,] iDensityMap, short iLevel){
			int aChanges = 0;
			// The loop walks a copy so the real border list can have entries removed and added
			// while it runs.
			ArrayList BorderClone = (ArrayList) oCluster.ExteriorBorder.Clone();
			foreach (short[] aPosition in BorderClone){
				short i = aPosition[0]; short j = aPosition[1]; short k = aPosition[2];
				if (iClusterMap[i,j,k]==0){
					// Add to cluster if possible:
					if (iDensityMap[i,j,k]>=iLevel){
					
						// Add to cluster:
						iClusterMap[i,j,k] = oCluster.Label;
						oCluster.Body.Add(new short[]{i,j,k});
						// Removal finds the entry by reference, which works because aPosition is
						// the same array object the clone holds.
						oCluster.ExteriorBorder.Remove(aPosition);

						// Add neighbours to exterior
						UpdateClusterExteriorBorder(oCluster, iClusterMap, iDensityMap, i, j, k);
						aChanges+=1;
					}
				}else{
					// The voxel is taken by another cluster
					oCluster.ExteriorBorder.Remove(aPosition);
				}
			}
		// Count of voxels added in this call; callers repeat until it returns 0.
		return aChanges;
		}

		/// <summary>
		/// Get neighbours as candidates for the extenction of a cluster
		/// </summary>
		/// <param name="oCluster"></param>
		/// <param name="iClusterMap"></param>
		/// <param name="iDensityMap"></param>
		/// <param name="iCurrent"></param>
		/// <param name="jCurrent"></param>
		/// <param name="kCurrent"></param>
		public static void UpdateClusterExteriorBorder(Cluster oCluster, short[,,] iClusterMap, short[,,] iDensityMap,int iCurrent, int jCurrent, int kCurrent){
			// Covers the 3x3x3 block around the new body voxel, clipped to the grid. Only free
			// voxels with a nonzero count are border candidates.
			int iLowerBoundX, iUpperBoundX, iLowerBoundY, iUpperBoundY, iLowerBoundZ, iUpperBoundZ;
			iLowerBoundX = Math.Max(0, iCurrent-1);
			iUpperBoundX = Math.Min(iClusterMap.GetUpperBound(0), iCurrent+1);
			iLowerBoundY = Math.Max(0, jCurrent-1);
			iUpperBoundY = Math.Min(iClusterMap.GetUpperBound(1), jCurrent+1);
			iLowerBoundZ = Math.Max(0, kCurrent-1);
			iUpperBoundZ = Math.Min(iClusterMap.GetUpperBound(2), kCurrent+1);
			for (int iCounter=iLowerBoundX; iCounter<=iUpperBoundX; iCounter++)
				for (int jCounter=iLowerBoundY; jCounter<=iUpperBoundY; jCounter++)
					for (int kCounter=iLowerBoundZ; kCounter<=iUpperBoundZ; kCounter++)
						if (iClusterMap[iCounter, jCounter, kCounter]==0)
							if (iDensityMap[iCounter,jCounter,kCounter]>0){
								short[] aPosition = new short[]{(short) iCounter, (short) jCounter, (short) kCounter};
								if (oCluster.ExteriorBorder.IndexOf(aPosition)<0) oCluster.ExteriorBorder.Add(aPosition);
							}
		}


		/// <summary>
		/// Initializes the image with color cluster numbers
		/// </summary>
		/// <param name="iDensityMap"></param>
		/// <param name="b26Neighbours">Search 26 neighbours for density or only 6</param>
		/// <param name="iHighestLabel"></param>
		/// <returns></returns>
		public static short[,,] DensityToColorClusterMapOld(short[,,] iDensityMap, bool b26Neighbours, out int iHighestLabel){
			//Create from image:
			int i,j,k, iUpperBoundX, iUpperBoundY, iUpperBoundZ;
			// Only distinct nonzero densities are gathered here; the voxel totals are counted but
			// not returned.
			int iHistogramTotals=0;
			int aVoxels = 0;
			short aCounter=0;
			short aDensity;
			short aHighestLabel=0;
			iUpperBoundX = iDensityMap.GetUpperBound(0); iUpperBoundY = iDensityMap.GetUpperBound(1); iUpperBoundZ = iDensityMap.GetUpperBound(2);
			short[,,] iClusterMap = new short[iUpperBoundX+1,iUpperBoundY+1,iUpperBoundZ+1];
			ArrayList alDensity = new ArrayList();
			for (i=0; i<=iUpperBoundX; i++)
				for (j=0; j<=iUpperBoundY; j++)
					for (k=0; k<=iUpperBoundZ; k++)
						if (iDensityMap[i,j,k]>0){
							if (alDensity.IndexOf(iDensityMap[i,j,k])==-1){
								alDensity.Add(iDensityMap[i,j,k]);
							}
							iHistogramTotals++;
						}

			// A last level of 0 lets the final pass label the voxels of the lowest density too.
			alDensity.Add((short)0);
			// Descending order, so with densities {5,3} the list becomes {5,3,0}.
			alDensity.Sort();
			alDensity.Reverse();
			// Starts at index 1 and uses each value as a strict threshold. In the {5,3,0} example
			// the first pass (threshold 3) handles density-5 voxels and the second (threshold 0)
			// handles density-3 voxels.
			for (aCounter=1; aCounter<alDensity.Count; aCounter++){
				aDensity = (short)alDensity[aCounter];
				//Update existing colorclusters
				for (i=0; i<=iUpperBoundX; i++)
					for (j=0; j<=iUpperBoundY; j++)
						for (k=0; k<=iUpperBoundZ; k++)
							if ((iClusterMap[i,j,k]>0)&&
								(iDensityMap[i,j,k]>aDensity)){
								// Grows each labelled voxel's cluster by flood fill into free
								// neighbours above the threshold, before any new cluster is
								// created in this pass.
								aVoxels=aVoxels+LabelNeighbours(iClusterMap, iDensityMap, i, j, k, iClusterMap[i,j,k], aDensity, b26Neighbours);
							}
				//Create new colorclusters
				for (i=0; i<=iUpperBoundX; i++)
					for (j=0; j<=iUpperBoundY; j++)
						for (k=0; k<=iUpperBoundZ; k++)
							if ((iClusterMap[i,j,k]==0)&&(iDensityMap[i,j,k]>aDensity)){
								// Stops at short.MaxValue; any later seeds reuse that label.
								if (aHighestLabel<short.MaxValue) aHighestLabel++;
                                // Each free voxel still above the threshold seeds a new label, and
                                // the fill claims its whole connected region, so later voxels in
                                // that region are skipped.
                                aVoxels += LabelNeighbours(iClusterMap, iDensityMap, i, j, k, aHighestLabel, aDensity, b26Neighbours);
							}
			}
			iHighestLabel = aHighestLabel;
			return iClusterMap;
		}

		/// <summary>
		/// Label all neighbours if they are above the given density
		/// </summary>
		/// <param name="iClusterMap"></param>
		/// <param name="iDensityMap"></param>
		/// <param name="iCurrent"></param>
		/// <param name="jCurrent"></param>
		/// <param name="kCurrent"></param>
		/// <param name="iLabel"></param>
		/// <param name="iThreshold"></param>
		/// <returns></returns>
		private static int LabelNeighbours(short[,,] iClusterMap, short[,,] iDensityMap, int iCurrent, int jCurrent, int kCurrent, short iLabel, short iThreshold, bool b26Neighbours) {
			// Recursive flood fill: sets the label here, then recurses into every free neighbour
			// whose density is above the threshold. With b26Neighbours it uses the full 3x3x3
			// block; otherwise only the voxels along the three axis lines. Returns how many voxels
			// received a new label.
			int iLabeled = 0;
			// A voxel that already carries the label is not counted, so calling this on existing
			// cluster voxels counts only the newly reached ones.
			if (iClusterMap[iCurrent,jCurrent,kCurrent] != iLabel) {
					iClusterMap[iCurrent,jCurrent,kCurrent] = iLabel;
				iLabeled++;
			}
			int iLowerBoundX, iUpperBoundX, iLowerBoundY, iUpperBoundY, iLowerBoundZ, iUpperBoundZ;
			iLowerBoundX = Math.Max(0, iCurrent-1);
			iUpperBoundX = Math.Min(iClusterMap.GetUpperBound(0), iCurrent+1);
			iLowerBoundY = Math.Max(0, jCurrent-1);
			iUpperBoundY = Math.Min(iClusterMap.GetUpperBound(1), jCurrent+1);
			iLowerBoundZ = Math.Max(0, kCurrent-1);
			iUpperBoundZ = Math.Min(iClusterMap.GetUpperBound(2), kCurrent+1);
			if (b26Neighbours){
				for (int iCounter=iLowerBoundX; iCounter<=iUpperBoundX; iCounter++)
					for (int jCounter=iLowerBoundY; jCounter<=iUpperBoundY; jCounter++)
						for (int kCounter=iLowerBoundZ; kCounter<=iUpperBoundZ; kCounter++)
							if ((iClusterMap[iCounter, jCounter, kCounter]==0)&&(iDensityMap[iCounter,jCounter,kCounter]>iThreshold))
								iLabeled += LabelNeighbours(iClusterMap, iDensityMap, iCounter, jCounter, kCounter, iLabel, iThreshold, b26Neighbours);
					}
			else  {
				// Six-connectivity: the three loops each vary one axis. The centre voxel is
				// already labelled, so it is skipped by the test.
				for (int iCounter=iLowerBoundX; iCounter<=iUpperBoundX; iCounter++)
					if ((iClusterMap[iCounter, jCurrent, kCurrent]==0)&&(iDensityMap[iCounter,jCurrent,kCurrent]>iThreshold))
						iLabeled += LabelNeighbours(iClusterMap, iDensityMap, iCounter, jCurrent, kCurrent, iLabel, iThreshold, b26Neighbours);
				for (int jCounter=iLowerBoundY; jCounter<=iUpperBoundY; jCounter++)
					if ((iClusterMap[iCurrent, jCounter, kCurrent]==0)&&(iDensityMap[iCurrent,jCounter,kCurrent]>iThreshold))
						iLabeled += LabelNeighbours(iClusterMap, iDensityMap, iCurrent, jCounter, kCurrent , iLabel, iThreshold, b26Neighbours);
				for (int kCounter=iLowerBoundZ; kCounter<=iUpperBoundZ; kCounter++)
					if ((iClusterMap[iCurrent, jCurrent, kCounter]==0)&&(iDensityMap[iCurrent,jCurrent,kCounter]>iThreshold))
						iLabeled += LabelNeighbours(iClusterMap, iDensityMap, iCurrent, jCurrent, kCounter, iLabel, iThreshold, b26Neighbours);
			}

			return iLabeled;
		}

		/// <summary>
		/// Maps every pixel to the cluster of its Lab voxel and writes that label as an 8-bit
		/// palette index. Each palette entry is set to the mean Lab colour of the pixels carrying
		/// that label, and index 0 is transparent. iClusterMap must come from a density map built
		/// with the same fVoxelSize.
		/// </summary>
		public static unsafe Bitmap ColorTo8BitPixelClusterMap (short[,,] iClusterMap, Bitmap oBitmap, double fVoxelSize){
			Rectangle aBounds = new Rectangle(0, 0, oBitmap.Width, oBitmap.Height);
			BitmapData aInputImageData = oBitmap.LockBits(aBounds, ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);
			long anInputImageData = aInputImageData.Scan0.ToInt64();
			Bitmap oColorLabels = new Bitmap (oBitmap.Width, oBitmap.Height, PixelFormat.Format8bppIndexed);
			BitmapData aOutputImageData = oColorLabels.LockBits(aBounds, ImageLockMode.ReadWrite, PixelFormat.Format8bppIndexed);
			long anOutputImageData = aOutputImageData.Scan0.ToInt64();
			ColorPalette aPalette = oColorLabels.Palette;
			aPalette.Entries[0]=Color.Transparent;
			int[] aColorsInCluster = new int[3];
			int[] aPixelsInCluster = new int[256];
			double[] aCenterColor = new double[3];
			double[] aColor = new double[3];
			double[,] aClusterMap = new double[256,3];
			for (int aY=0; aY<aInputImageData.Height; aY++){
				byte* aInput = (byte*) anInputImageData+(aY*aInputImageData.Stride);
				byte* anOutput = (byte*) anOutputImageData+(aY*aOutputImageData.Stride);
				// 24bpp pixels are stored as blue, green, red, so the first byte goes into index
				// 2.
				for (int aX=0; aX<aInputImageData.Width; aX++){
					// Classify based on region number:
					aColorsInCluster[2] = *(aInput++);
					aColorsInCluster[1] = *(aInput++);
					aColorsInCluster[0] = *(aInput++);
					ColorUtil.GammaRGBToRGB(aColorsInCluster, aCenterColor);
					ColorUtil.sRGBToCIELab(aCenterColor, aColor);
					int i,j,k;
					CIELabToVoxelIndices(aColor, fVoxelSize, out i, out j, out k);
					byte aCluster=0;
					// Labels above 255 are all folded into index 255, whose palette colour then
					// averages all of them.
					if (iClusterMap[i,j,k]>255){
						// To prevent overflow:
						aCluster=255;
					}else{
						aCluster=(byte) iClusterMap[i,j,k];
					}
					aPixelsInCluster[aCluster]++;
					// Running Lab sums per index, divided by the pixel counts below to give each
					// label's mean colour.
					aClusterMap[aCluster,0]+=aColor[0];
					aClusterMap[aCluster,1]+=aColor[1];
					aClusterMap[aCluster,2]+=aColor[2];
					*anOutput = aCluster;
					anOutput++;
				}
			}
			oBitmap.UnlockBits(aInputImageData);
			oColorLabels.UnlockBits(aOutputImageData);
			
			// Set representative colors:
			for (int i=1; i<256; i++){
				// Indices with no pixels keep their default palette entries.
				if (aPixelsInCluster[i]>0){
					for (int j=0; j<3; j++) aColor[j] = aClusterMap[i,j]/aPixelsInCluster[i];
					aPalette.Entries[i]=Color.FromArgb(255, ColorUtil.CIELabToColor(aColor));
				}
			}
			oColorLabels.Palette = aPalette;

			return oColorLabels;
		}

		/// <summary>
		/// Like the 8-bit version, but writes the raw 16-bit cluster label into each RGB565 pixel,
		/// so the values are label numbers, not colours, and there is no palette and no clamping.
		/// </summary>
		public static unsafe Bitmap ColorToPixelClusterMap(short[,,] iClusterMap, Bitmap oBitmap, double fVoxelSize){
			Rectangle aBounds = new Rectangle(0, 0, oBitmap.Width, oBitmap.Height);
			BitmapData aInputImageData = oBitmap.LockBits(aBounds, ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);
			long anInputImageData = aInputImageData.Scan0.ToInt64();
			Bitmap oColorLabels = new Bitmap (oBitmap.Width, oBitmap.Height, PixelFormat.Format16bppRgb565);
			BitmapData aOutputImageData = oColorLabels.LockBits(aBounds, ImageLockMode.ReadWrite, PixelFormat.Format16bppRgb565);
			long anOutputImageData = aOutputImageData.Scan0.ToInt64();
			int[] aColorsInCluster = new int[3];
			double[] aCenterColor = new double[3];
			double[] aColor = new double[3];
			for (int aY=0; aY<aInputImageData.Height; aY++){
				byte* aInput = (byte*) anInputImageData+(aY*aInputImageData.Stride);
				short* anOutput = (short*) (anOutputImageData+(aY*aOutputImageData.Stride));
				for (int aX=0; aX<aInputImageData.Width; aX++){
					// Classify based on region number:
					aColorsInCluster[2] = *(aInput++);
					aColorsInCluster[1] = *(aInput++);
					aColorsInCluster[0] = *(aInput++);
					ColorUtil.GammaRGBToRGB(aColorsInCluster, aCenterColor);
					ColorUtil.sRGBToCIELab(aCenterColor, aColor);
					int i,j,k;
					// The grid lookup relies on iClusterMap having the dimensions CIELabDensityMap
					// gives for this fVoxelSize.
					CIELabToVoxelIndices(aColor, fVoxelSize, out i, out j, out k);
					*anOutput = iClusterMap[i,j,k];
					anOutput++;
				}
			}
			oBitmap.UnlockBits(aInputImageData);
			oColorLabels.UnlockBits(aOutputImageData);
			return oColorLabels;
		}
		
		/// <summary>
		/// L is clamped to [0,100] and a, b to [-100,100] (shifted by +100), then divided by the
		/// voxel size and floored. For example, size 5 and Lab (52, -13, 150) give i=10,
		/// j=floor(87/5)=17, k=floor(200/5)=40.
		/// </summary>
		private static void CIELabToVoxelIndices(double[] sLab, double fVoxelSize, out int i, out int j, out int k){
			i =  (int) Math.Floor(Math.Min(Math.Max(sLab[0],0),100)/fVoxelSize);
			j =  (int) Math.Floor((Math.Min(Math.Max(sLab[1],-100),100)+100)/fVoxelSize);
			k =  (int) Math.Floor((Math.Min(Math.Max(sLab[2],-100),100)+100)/fVoxelSize);
		}
		
		/// <summary>
		/// Inverse of the above, giving the lower corner of the voxel, not its centre. For example,
		/// i=10 at size 5 gives L=50.
		/// </summary>
		private static void VoxelIndicesToCIELab(int i, int j, int k, double fVoxelSize, double[] sLab){
			sLab[0] = (i*fVoxelSize);
			sLab[1] = (j*fVoxelSize-100);
			sLab[2] = (k*fVoxelSize-100);
		}
		
		/// <summary>
		/// Builds a 3D histogram of pixel counts per Lab voxel over the whole image.
		/// </summary>
		public static unsafe short[,,] CIELabDensityMap(Bitmap oBitmap, double fVoxelSize, int iSmooth){
			Rectangle aBounds = new Rectangle(0, 0, oBitmap.Width, oBitmap.Height);
			BitmapData aInputImageData = oBitmap.LockBits(aBounds, ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);
			long anInputImageData = aInputImageData.Scan0.ToInt64();
			byte* aInput;
			int i,j;
			int x,y,z;
			int[] aInPixel = new int[3];
			double[] aColor = new double[3];
			double[] aLabColor = new double[3];
			
			// Make 3D histogram map:
			int m = (int) Math.Round(100/fVoxelSize);
			int n = (int) Math.Round(200/fVoxelSize);
			// Sized round(100/size)+1 by round(200/size)+1 on each chroma axis. Round is never
			// below floor, so the largest index from CIELabToVoxelIndices always fits; for example
			// size 6 gives 18 L cells, and L=100 maps to index 16.
			short[,,] aHistogramMap = new short[m+1,n+1,n+1];
			for (j=0; j<aInputImageData.Height; j++){
				aInput = (byte*) anInputImageData+(j*aInputImageData.Stride);
				for (i=0; i<aInputImageData.Width; i++){
					aInPixel[2] = *(aInput++);
					aInPixel[1] = *(aInput++);
					aInPixel[0] = *(aInput++);
					ColorUtil.GammaRGBToRGB(aInPixel, aColor);
					ColorUtil.sRGBToCIELab(aColor, aLabColor);
					CIELabToVoxelIndices(aLabColor, fVoxelSize, out x, out y, out z);
					// Counts stop at short.MaxValue-1 so they never wrap to a negative value.
					if (aHistogramMap[x,y,z]<short.MaxValue-1) aHistogramMap[x,y,z]++;
				}
			}
			oBitmap.UnlockBits(aInputImageData);
			
			return aHistogramMap;
		}

		/// <summary>
		/// Makes a density map of the colors projected on the CIELab a*b* plane
		/// </summary>
		public static unsafe short[,] CIEabDensityMap(Bitmap oBitmap, double fVoxelSize, int iSmooth){
			Rectangle aBounds = new Rectangle(0, 0, oBitmap.Width, oBitmap.Height);
			BitmapData aInputImageData = oBitmap.LockBits(aBounds, ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);
			long anInputImageData = aInputImageData.Scan0.ToInt64();
			byte* aInput;
			int i,j;
			int[] aInPixel = new int[3];
			double[] aColor = new double[3];
			double[] aLabColor = new double[3];
			
			// Make 2D histogram map:
			int m = (int) (160/fVoxelSize);
			// Covers a* and b* from -80 to 80 in trunc(160/size) cells per axis, so for example
			// size 4 gives a 40x40 grid.
			short[,] aHistogramMap = new short[m,m];
			for (j=0; j<aInputImageData.Height; j++){
				aInput = (byte*) anInputImageData+(j*aInputImageData.Stride);
				for (i=0; i<aInputImageData.Width; i++){
					aInPixel[2] = *(aInput++);
					aInPixel[1] = *(aInput++);
					aInPixel[0] = *(aInput++);
					ColorUtil.GammaRGBToRGB(aInPixel, aColor);
					ColorUtil.sRGBToCIELab(aColor, aLabColor);
					// Values are shifted by 80, divided and floored, then clamped to [0, m-1], so
					// colours outside ±80 land in the edge cells. For example, a*=-13 at size 4
					// maps to cell 16.
					aLabColor[1] = Math.Min(m - 1, Math.Max(0, Math.Floor((aLabColor[1]+80)/fVoxelSize)));
					aLabColor[2] = Math.Min(m - 1, Math.Max(0, Math.Floor((aLabColor[2]+80)/fVoxelSize)));
					if (aHistogramMap[(int)aLabColor[1],(int)aLabColor[2]]<short.MaxValue-1) aHistogramMap[(int)aLabColor[1],(int)aLabColor[2]]++;
				}
			}
			oBitmap.UnlockBits(aInputImageData);
			
			return aHistogramMap;
		}
		
		
	}
}
