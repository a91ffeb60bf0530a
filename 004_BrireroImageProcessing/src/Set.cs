/*
 * Implements set operations on bitmaps: complement, intersection, union, difference and
 * exclusive-or, each as a nested class. Every operation edits pixels in place through raw pointers
 * into locked bitmap data, limited to the region that Util.LoopRectangle derives from the
 * operation's Rectangle property. The Apply overloads first produce a writable copy of the first
 * image, with Image.Copy or Image.CopyData, and then call ApplyInPlace. The Bitmap form of
 * ApplyInPlace locks the whole bitmap in its own pixel format and passes the BitmapData to the
 * pointer loop. The binary operations write the result into the first image and only read the
 * second.
 */
namespace Brirero.ImageProcessing {
	using System;
	using System.Drawing;
	using System.Drawing.Imaging;

	/// <summary>
	/// Set itself holds no state; it only groups the operation classes.
	/// </summary>
	public class Set {
		public Set() {
		}

		/// <summary>
		/// Inverts each pixel in the loop region of a single image.
		/// </summary>
		public class Complement : IUnaryOperation, IUnaryInPlaceChainableOperation, IRectangleRestrictedOperation {
			/// <summary>
			/// Read only by ApplyInPlace(BitmapData), which passes it to Util.LoopRectangle
			/// together with the locked data to get the pixel bounds to visit.
			/// </summary>
			private Rectangle rectangle;

			public Complement() {
			}

			public Rectangle Rectangle {
				get { return rectangle; }
				set { rectangle = value; }
			}

			/// <summary>
			/// Runs the in-place pass on the bitmap returned by Image.Copy and hands that bitmap
			/// back.
			/// </summary>
			public Bitmap Apply(Bitmap source) {
				Bitmap destination = Image.Copy(source);
				ApplyInPlace(destination);
				return destination;
			}

			/// <summary>
			/// The destination is filled from source by Image.CopyData before inversion, so its
			/// loop region ends up holding the inverted source.
			/// </summary>
			public void Apply(Bitmap source, Bitmap destination) {
				Image.CopyData(source, destination);
				ApplyInPlace(destination);
			}

			public void ApplyInPlace(Bitmap source) {
				Rectangle rectangle = new Rectangle(0, 0, source.Width, source.Height);
				// The bitmap is locked in its own pixel format, so the switch below sees the
				// native byte layout and unsupported formats reach the default branch.
				BitmapData sourceData = source.LockBits(rectangle, ImageLockMode.ReadWrite, source.PixelFormat);
				try {
					ApplyInPlace(sourceData);
				} finally {
					source.UnlockBits(sourceData);
				}
			}

			public unsafe void ApplyInPlace(BitmapData sourceData) {
				byte* srcP = (byte*)sourceData.Scan0.ToPointer();
				int stride = sourceData.Stride;

				// The loop works in pixel coordinates, and each row pointer is rebuilt from the
				// stride because rows can carry padding.
				Rectangle loopRect = Util.LoopRectangle(rectangle, sourceData);
				switch (sourceData.PixelFormat) {
					case PixelFormat.Format24bppRgb:
						// These buffers are allocated once and reused for every pixel.
						int[] sourceRGB = new int[3];
						double[] sourceRGBFloat = new double[3];
						for (int y = loopRect.Top; y < loopRect.Bottom; y++) {
							byte* src = srcP + y * stride + loopRect.Left * 3;
							for (int x = loopRect.Left; x < loopRect.Right; x++) {
								Image24.GetPixel(src, sourceRGB);
								// The complement is taken on the values produced by GammaRGBToRGB
								// rather than on the raw bytes, and the result is converted back
								// with RGBToGammaRGB before it is stored.
								ColorUtil.GammaRGBToRGB(sourceRGB, sourceRGBFloat);

								sourceRGBFloat[0] = 1 - sourceRGBFloat[0];
								sourceRGBFloat[1] = 1 - sourceRGBFloat[1];
								sourceRGBFloat[2] = 1 - sourceRGBFloat[2];

								ColorUtil.RGBToGammaRGB(sourceRGBFloat, sourceRGB);
								Image24.SetPixel(src, sourceRGB);

								src += 3;
							}
						}
						break;

					case PixelFormat.Format1bppIndexed:
						for (int y = loopRect.Top; y < loopRect.Bottom; y++) {
							// Eight pixels share a byte. For example, Left = 13 starts at byte 1
							// of the row with bit position 5.
							byte* sourcePctr = srcP + y * stride + loopRect.Left / 8;
							int pctrBitPos = loopRect.Left % 8;
							for (int x = loopRect.Left; x < loopRect.Right; x++) {
								Image1.SetPixel(sourcePctr, pctrBitPos, !Image1.GetPixel(sourcePctr, pctrBitPos));

								// After bit position 7 the walk moves to bit 0 of the next byte,
								// so a region may start and end in the middle of a byte.
								if (pctrBitPos == 7) {
									pctrBitPos = 0;
									sourcePctr++;
								} else {
									pctrBitPos++;
								}
							}
						}
						break;

					case PixelFormat.Format8bppIndexed:
						for (int y = loopRect.Top; y < loopRect.Bottom; y++) {
							byte* sourcePctr = srcP + y * stride + loopRect.Left;
							for (int x = loopRect.Left; x < loopRect.Right; x++) {
								*sourcePctr = (byte)(255 - *sourcePctr);
								sourcePctr++;
							}
						}
						break;

					default:
						// Every pixel format not handled above ends here.
						throw new ArgumentException("This filter does not support " + sourceData.PixelFormat.ToString());
				}
			}
		}

		/// <summary>
		/// Combines two images so that the first keeps only what both share.
		/// </summary>
		public class Intersect : IBinaryOperation, IBinaryInPlaceChainableOperation, IRectangleRestrictedOperation {
			private Rectangle rectangle;

			public Intersect() {
			}

			public Rectangle Rectangle {
				get { return rectangle; }
				set { rectangle = value; }
			}

			public Bitmap Apply(Bitmap source1, Bitmap source2) {
				Bitmap destination = Image.Copy(source1);
				ApplyInPlace(destination, source2);
				return destination;
			}

			public void Apply(Bitmap source1, Bitmap source2, Bitmap destination) {
				Image.CopyData(source1, destination);
				ApplyInPlace(destination, source2);
			}

			public void ApplyInPlace(Bitmap source1, Bitmap source2) {
				// Both bitmaps are locked with source1's width and height, so source2 must be at
				// least that large.
				Rectangle rectangle = new Rectangle(0, 0, source1.Width, source1.Height);
				// source2 is locked first, so that when its lock fails source1 is not left locked.
				BitmapData source2Data = source2.LockBits(rectangle, ImageLockMode.ReadOnly, source2.PixelFormat);
				BitmapData source1Data = source1.LockBits(rectangle, ImageLockMode.ReadWrite, source1.PixelFormat);
				try {
					ApplyInPlace(source1Data, source2Data);
				} finally {
					source1.UnlockBits(source1Data);
					source2.UnlockBits(source2Data);
				}
			}

			public unsafe void ApplyInPlace(BitmapData source1Data, BitmapData source2Data) {
				// Both images must be 1 bit per pixel; any other format throws before memory is
				// touched.
				if (source1Data.PixelFormat != PixelFormat.Format1bppIndexed ||
					source2Data.PixelFormat != PixelFormat.Format1bppIndexed) {
					throw new ArgumentException("This filter only accepts 1 bit / pixel images");
				}

				byte* p1P = (byte*)source1Data.Scan0.ToPointer();
				byte* p2P = (byte*)source2Data.Scan0.ToPointer();
				// Only source1's stride is used, and the same byte offset addresses both images,
				// so the two must share the same row layout.
				int stride = source1Data.Stride;

				Rectangle loopRect = Util.LoopRectangle(rectangle, source1Data);
				switch (source1Data.PixelFormat) {
					case PixelFormat.Format1bppIndexed:
						for (int y = loopRect.Top; y < loopRect.Bottom; y++) {
							int offset = y * stride + loopRect.Left / 8;
							byte* p1 = p1P + offset;
							byte* p2 = p2P + offset;
							int bitPos = loopRect.Left % 8;

							for (int x = loopRect.Left; x < loopRect.Right; x++) {
								// Each pixel in source1 stays set only if it is set in both
								// images.
								Image1.SetPixel(p1, bitPos, Image1.GetPixel(p1, bitPos) && Image1.GetPixel(p2, bitPos));
								if (bitPos == 7) {
									bitPos = 0;
									p1++;
									p2++;
								} else {
									bitPos++;
								}
							}
						}
						break;

					case PixelFormat.Format8bppIndexed:
						for (int y = loopRect.Top; y < loopRect.Bottom; y++) {
							int offset = y * stride + loopRect.Left;
							byte* p1 = p1P + offset;
							byte* p2 = p2P + offset;
							for (int x = loopRect.Left; x < loopRect.Right; x++) {
								*p1 = Math.Min(*p1, *p2);
								p1++;
								p2++;
							}
						}
						break;

					case PixelFormat.Format24bppRgb:
						for (int y = loopRect.Top; y < loopRect.Bottom; y++) {
							int offset = y * stride + loopRect.Left * 3;
							byte* p1 = p1P + offset;
							byte* p2 = p2P + offset;
							for (int x = loopRect.Left; x < loopRect.Right; x++) {
								*p1 = Math.Min(*p1, *p2);
								p1++;
								p2++;

								*p1 = Math.Min(*p1, *p2);
								p1++;
								p2++;

								*p1 = Math.Min(*p1, *p2);
								p1++;
								p2++;
							}
						}
						break;

					default:
						throw new ArgumentException("This filter does not support " + source1Data.PixelFormat.ToString());
				}
			}
		}

		/// <summary>
		/// Combines two images so that the first keeps what either one has.
		/// </summary>
		public class Union : IBinaryOperation, IBinaryInPlaceChainableOperation, IRectangleRestrictedOperation {
			private Rectangle rectangle;

			public Union() {
			}

			public Rectangle Rectangle {
				get { return rectangle; }
				set { rectangle = value; }
			}

			public Bitmap Apply(Bitmap source1, Bitmap source2) {
				Bitmap destination = Image.Copy(source1);
				ApplyInPlace(destination, source2);
				return destination;
			}

			public void Apply(Bitmap source1, Bitmap source2, Bitmap destination) {
				Image.Copy(source1, destination);
				ApplyInPlace(destination, source2);
			}

			public void ApplyInPlace(Bitmap source1, Bitmap source2) {
				Rectangle rectangle = new Rectangle(0, 0, source1.Width, source1.Height);
				BitmapData source1Data = source1.LockBits(rectangle, ImageLockMode.ReadWrite, source1.PixelFormat);
				BitmapData source2Data = source2.LockBits(rectangle, ImageLockMode.ReadOnly, source2.PixelFormat);
				try {
					ApplyInPlace(source1Data, source2Data);
				} finally {
					source1.UnlockBits(source1Data);
					source2.UnlockBits(source2Data);
				}
			}

			public unsafe void ApplyInPlace(BitmapData source1Data, BitmapData source2Data) {
				byte* p1P = (byte*)source1Data.Scan0.ToPointer();
				byte* p2P = (byte*)source2Data.Scan0.ToPointer();
				int stride = source1Data.Stride;

				Rectangle loopRect = Util.LoopRectangle(rectangle, source1Data);
				switch (source1Data.PixelFormat) {
					case PixelFormat.Format1bppIndexed:
						for (int y = loopRect.Top; y < loopRect.Bottom; y++) {
							int offset = y * stride + loopRect.Left / 8;
							byte* p1 = p1P + offset;
							byte* p2 = p2P + offset;
							int bitPos = loopRect.Left % 8;

							for (int x = loopRect.Left; x < loopRect.Right; x++) {
								// Each pixel in source1 becomes set if it is set in either image.
								Image1.SetPixel(p1, bitPos, Image1.GetPixel(p1, bitPos) || Image1.GetPixel(p2, bitPos));
								if (bitPos == 7) {
									bitPos = 0;
									p1++;
									p2++;
								} else {
									bitPos++;
								}
							}
						}
						break;

					case PixelFormat.Format8bppIndexed:
						for (int y = loopRect.Top; y < loopRect.Bottom; y++) {
							int offset = y * stride + loopRect.Left;
							byte* p1 = p1P + offset;
							byte* p2 = p2P + offset;
							for (int x = loopRect.Left; x < loopRect.Right; x++) {
								*p1 = Math.Max(*p1, *p2);
								p1++;
								p2++;
							}
						}
						break;

					case PixelFormat.Format24bppRgb:
						for (int y = loopRect.Top; y < loopRect.Bottom; y++) {
							int offset = y * stride + loopRect.Left * 3;
							byte* p1 = p1P + offset;
							byte* p2 = p2P + offset;
							for (int x = loopRect.Left; x < loopRect.Right; x++) {
								*p1 = Math.Max(*p1, *p2);
								p1++;
								p2++;

								*p1 = Math.Max(*p1, *p2);
								p1++;
								p2++;

								*p1 = Math.Max(*p1, *p2);
								p1++;
								p2++;
							}
						}
						break;
					default:
						throw new ArgumentException("This filter does not support " + source1Data.PixelFormat.ToString());
				}
			}
		}

		/// <summary>
		/// Keeps what is in the first image but not in the second.
		/// </summary>
		public class Exclude : IBinaryOperation, IBinaryInPlaceChainableOperation, IRectangleRestrictedOperation {
			private Rectangle rectangle;

			public Exclude() {
			}

			public Rectangle Rectangle {
				get { return rectangle; }
				set { rectangle = value; }
			}

			public Bitmap Apply(Bitmap source1, Bitmap source2) {
				Bitmap destination = Image.Copy(source1);
				ApplyInPlace(destination, source2);
				return destination;
			}

			public void Apply(Bitmap source1, Bitmap source2, Bitmap destination) {
				Image.CopyData(source1, destination);
				ApplyInPlace(destination, source2);
			}

			public void ApplyInPlace(Bitmap source1, Bitmap source2) {
				Rectangle rectangle = new Rectangle(0, 0, source1.Width, source1.Height);
				BitmapData source1Data = source1.LockBits(rectangle, ImageLockMode.ReadWrite, source1.PixelFormat);
				BitmapData source2Data = source2.LockBits(rectangle, ImageLockMode.ReadOnly, source2.PixelFormat);
				// The in-place pass runs between locking and unlocking both bitmaps.
				ApplyInPlace(source1Data, source2Data);
				source1.UnlockBits(source1Data);
				source2.UnlockBits(source2Data);
			}

			// Please note that in the 1 bit per pixel image, 1 means white! In all other images, black is 0, white is 1.
			public unsafe void ApplyInPlace(BitmapData source1Data, BitmapData source2Data) {
				byte* p1P = (byte*)source1Data.Scan0.ToPointer();
				byte* p2P = (byte*)source2Data.Scan0.ToPointer();
				int stride = source1Data.Stride;

				// As in the other operations, the loop region and stride come from source1 and the
				// offsets are reused for source2.
				Rectangle loopRect = Util.LoopRectangle(rectangle, source1Data);
				switch (source1Data.PixelFormat) {
					case PixelFormat.Format1bppIndexed:
						for (int y = loopRect.Top; y < loopRect.Bottom; y++) {
							int offset = y * stride + loopRect.Left / 8;
							byte* p1 = p1P + offset;
							byte* p2 = p2P + offset;
							int bitPos = loopRect.Left % 8;

							for (int x = loopRect.Left; x < loopRect.Right; x++) {
								// A pixel stays set only where source1 is set and source2 is not.
								Image1.SetPixel(p1, bitPos, Image1.GetPixel(p1, bitPos) && !Image1.GetPixel(p2, bitPos));
								if (bitPos == 7) {
									bitPos = 0;
									p1++;
									p2++;
								} else {
									bitPos++;
								}
							}
						}
						break;

					case PixelFormat.Format8bppIndexed:
						for (int y = loopRect.Top; y < loopRect.Bottom; y++) {
							int offset = y * stride + loopRect.Left;
							byte* p1 = p1P + offset;
							byte* p2 = p2P + offset;
							for (int x = loopRect.Left; x < loopRect.Right; x++) {
								*p1 = Math.Min(*p1, (byte)(255 - *p2));
								p1++;
								p2++;
							}
						}
						break;

					case PixelFormat.Format24bppRgb:
						// Two buffer pairs are kept, because both pixels must be converted before
						// they are combined.
						int[] sourceRGB = new int[3];
						double[] sourceRGBFloat = new double[3];
						int[] source2RGB = new int[3];
						double[] source2RGBFloat = new double[3];
						for (int y = loopRect.Top; y < loopRect.Bottom; y++) {
							int offset = y * stride + loopRect.Left * 3;
							byte* p1 = p1P + offset;
							byte* p2 = p2P + offset;
							for (int x = loopRect.Left; x < loopRect.Right; x++) {
								Image24.GetPixel(p1, sourceRGB);
								ColorUtil.GammaRGBToRGB(sourceRGB, sourceRGBFloat);
								Image24.GetPixel(p2, source2RGB);
								ColorUtil.GammaRGBToRGB(source2RGB, source2RGBFloat);
								// Each channel is min(a, 1 - b) on the converted values, which
								// mirrors the 8-bit rule.
								sourceRGBFloat[0] = Math.Min(sourceRGBFloat[0], 1 - source2RGBFloat[0]);
								sourceRGBFloat[1] = Math.Min(sourceRGBFloat[1], 1 - source2RGBFloat[1]);
								sourceRGBFloat[2] = Math.Min(sourceRGBFloat[2], 1 - source2RGBFloat[2]);
								ColorUtil.RGBToGammaRGB(sourceRGBFloat, sourceRGB);

								Image24.SetPixel(p1, sourceRGB);

								// Both pointers step three bytes, one whole pixel, at a time.
								p1 += 3;
								p2 += 3;
							}
						}
						break;

					default:
						throw new ArgumentException("This filter does not support " + source1Data.PixelFormat.ToString());
				}
			}
		}

		/// <summary>
		/// Keeps the pixels that are set in exactly one of the two images.
		/// </summary>
		public class Xor : IBinaryOperation, IBinaryInPlaceChainableOperation, IRectangleRestrictedOperation {
			private Rectangle rectangle;

			public Xor() {
			}

			public Rectangle Rectangle {
				get { return rectangle; }
				set { rectangle = value; }
			}

			public Bitmap Apply(Bitmap source1, Bitmap source2) {
				Bitmap destination = Image.Copy(source1);
				ApplyInPlace(destination, source2);
				return destination;
			}

			public void Apply(Bitmap source1, Bitmap source2, Bitmap destination) {
				Image.CopyData(source1, destination);
				ApplyInPlace(destination, source2);
			}

			public void ApplyInPlace(Bitmap source1, Bitmap source2) {
				Rectangle rectangle = new Rectangle(0, 0, source1.Width, source1.Height);
				BitmapData source1Data = source1.LockBits(rectangle, ImageLockMode.ReadWrite, source1.PixelFormat);
				BitmapData source2Data = source2.LockBits(rectangle, ImageLockMode.ReadOnly, source2.PixelFormat);
				ApplyInPlace(source1Data, source2Data);
				source1.UnlockBits(source1Data);
				source2.UnlockBits(source2Data);
			}

			public unsafe void ApplyInPlace(BitmapData source1Data, BitmapData source2Data) {
				// Only 1 bit per pixel images are accepted, so the loop below needs no format
				// switch.
				if (source1Data.PixelFormat != PixelFormat.Format1bppIndexed ||
					source2Data.PixelFormat != PixelFormat.Format1bppIndexed) {
					throw new ArgumentException("This filter only accepts 1 bit / pixel images");
				}

				byte* p1P = (byte*)source1Data.Scan0.ToPointer();
				byte* p2P = (byte*)source2Data.Scan0.ToPointer();
				int stride = source1Data.Stride;

				Rectangle loopRect = Util.LoopRectangle(rectangle, source1Data);
				// The bit walk matches the other operations: it starts at byte Left / 8 and bit
				// Left % 8, and moves to the next byte after bit 7.
				for (int y = loopRect.Top; y < loopRect.Bottom; y++) {
					int offset = y * stride + loopRect.Left / 8;
					byte* p1 = p1P + offset;
					byte* p2 = p2P + offset;
					int bitPos = loopRect.Left % 8;

					for (int x = loopRect.Left; x < loopRect.Right; x++) {
						bool first = Image1.GetPixel(p1, bitPos);
						bool second = Image1.GetPixel(p2, bitPos);
						// The expression is true when exactly one of the two bits is set. For
						// example, true with false gives true, and true with true gives false.
						Image1.SetPixel(p1, bitPos, first && !second || (!first && second));
						if (bitPos == 7) {
							bitPos = 0;
							p1++;
							p2++;
						} else {
							bitPos++;
						}
					}
				}
			}
		}
	}
}
