using System;
using System.Drawing;
using System.Drawing.Imaging;

namespace Brirero.ImageProcessing
{
	/// <summary>
	/// Removes uneven illumination by estimating a background light field and dividing the source
	/// image by it.
	/// </summary>
	public class ShadingCorrection
	{
		/// <summary>
		/// Models for background fitting
		/// </summary>
		public enum Model {None,Polynomial,GaussianLightCenter,GaussianDarkCenter,GaussiansLightCenter,GaussiansDarkCenter};

		/// <summary>
		/// The Morphology and Model shading correction algorithm, very powerful
		/// for a variaty of shading problems
		/// </summary>
		public class MorphologyAndModel:IUnaryOperation
		{
			#region Fields

			/// <summary>
			/// The image data for the model fitter
			/// </summary>
			BitmapData modelInputData;

			/// <summary>
			/// The model
			/// </summary>
			Model model=Model.None;

			/// <summary>
			/// The undersampling factor for the reduced size image to which the morphological filtering is applied
			/// </summary>
			int imageUnderSampling=4;

			/// <summary>
			/// The width and height of the object in pixel
			/// </summary>
			int objectSize;

			/// <summary>
			/// The undersampling factor for the reduced size image for modelling 
			/// </summary>
			int modelUnderSampling=4;

			/// <summary>
			/// The image after morphological filtering. (this should be, as far as possible, the lightfield)
			/// </summary>
			Bitmap filteredImage;

			/// <summary>
			/// The modelled light field
			/// </summary>
			Bitmap lightField;

			#endregion

			#region Constructors

			public MorphologyAndModel()
			{
			}

			#endregion

			#region Properties
			/// <summary>
			/// The model type
			/// </summary>
			public Model Model
			{
				get
				{return model;}
				set
				{model=value;}
			}
			/// <summary>
			/// The image under sampling factor for the morphology (the image is undersampled before filtering to save time)
			/// </summary>
			public int ImageUnderSampling
			{
				get
				{return imageUnderSampling;}
				set
				{imageUnderSampling=value;}
			}
			/// <summary>
			/// The approximate width and height of the objects in the image
			/// </summary>
			public int ObjectSize
			{
				get
				{return objectSize;}
				set
				{objectSize=value;}
			}
			/// <summary>
			/// The undersampling factor for modelling
			/// </summary>
			public int ModelUnderSampling
			{
				get
				{return modelUnderSampling;}
				set
				{modelUnderSampling=value;}
			}
			/// <summary>
			/// An image containing the morphology filtering result after the Apply function.
			/// </summary>
			public Bitmap FilteredImage
			{
				get
				{return filteredImage;}
			}
			/// <summary>
			/// An image containing the modelled lightfield after the Apply function.
			/// </summary>
			public Bitmap LightField
			{
				get
				{return lightField;}
			}
			
			#endregion

			#region Metods
			public Bitmap Apply(Bitmap source)
			{
				Bitmap destination=new Bitmap(source.Width,source.Height,source.PixelFormat);
				Apply(source,destination);
				return  destination;
			}

			public void Apply(Bitmap source,Bitmap destination)
			{
				Morphology.Close closeFilter;
				
				Size size=new Size(source.Width,source.Height);
				// Morphology runs on a reduced image to save time. An under sampling factor larger
				// than the image size gives a zero size.
				Size sizeFilter=new Size(source.Width/imageUnderSampling,source.Height/imageUnderSampling);
				// Both dimensions use the width, so the model image is always square whatever the
				// source aspect ratio.
				Size sizeModel=new Size(source.Width/modelUnderSampling,source.Width/modelUnderSampling);
				int objectFilterSize;

				if(objectSize>0)
				{
					// The structuring element is scaled to the reduced image. With objectSize 40
					// and under sampling 4 it is 10 pixels.
					objectFilterSize=objectSize/imageUnderSampling;
					// Closing removes objects darker than the background that are smaller than the
					// ball, leaving the lighter surrounding light field.
					closeFilter=new Morphology.Close(objectFilterSize,Morphology.StructuringElementType.Ball,1);
					if(imageUnderSampling>1)
						filteredImage=Image.Resize(closeFilter.Apply(Image.Resize(source,sizeFilter)),size);
					else
						filteredImage=closeFilter.Apply(source);
				}
				else
					filteredImage=Image.Copy(source);

				// filteredImage must be set before this call because the model is fitted to it.
				// With Model.None the light field is filteredImage itself.
				lightField=FindModel(filteredImage);
			
				Arithmetic.Divide divideFilter=new Arithmetic.Divide();

				// Division happens in place on destination, so the source data is copied into it
				// first.
				Image.CopyData(source,destination);
				
				Statistics histo=new Statistics(source);

				if(source.PixelFormat==PixelFormat.Format24bppRgb)
				{
					double[] m=new double[3];
					// The scale factor is the image mean converted to linear RGB, so the corrected
					// image keeps roughly the original overall brightness.
					ColorUtil.GammaRGBToRGB(histo.Mean(),m);
					divideFilter.ScaleFactor=m;
				}
				else
				{
					double[] m=new double[1];
					m=histo.Mean();
					// The grey mean is normalised to 0..1, since the 8-bit division scales bytes
					// as they are.
					m[0]=m[0]/255d;
					divideFilter.ScaleFactor=m;
				}

				divideFilter.ApplyInPlace(destination,lightField);
			}

			/// <summary>
			/// Setup the polynomial design matrix for model fitting
			/// </summary>
			/// <param name="data">An array with data at different positions</param>
			/// <returns>Design matrix</returns>
			private double[,] PolynomialModelSVDDesignMatrix(double[,] data)
			{
				int rows=data.GetLength(0); 
				int cols=data.GetLength(1);
				int N=rows*cols;

				// There are six columns per pixel, one for each term of a second order 2D
				// polynomial: 1, x, y, x², y² and xy.
				double[,] A=new double[N,6];
				for(int i=0;i<rows;i++)
				{
					for(int j=0;j<cols;j++)
					{
						int offSet=i*cols+j;
						A[offSet,0]=1;
						// Coordinates are scaled to about -1..1, so the fitted parameters do not
						// depend on image size. For cols=4, j runs 0..3 and gives -1, -0.5, 0,
						// 0.5.
						A[offSet,1]=(2d*j/cols)-1;
						A[offSet,2]=(2d*i/rows)-1;
						A[offSet,3]=Math.Pow(A[offSet,1],2);
						A[offSet,4]=Math.Pow(A[offSet,2],2);
						A[offSet,5]=A[offSet,1]*A[offSet,2];
					}
				}
				return A;
			}

			/// <summary>
			/// Calculate the polynomial model values
			/// </summary>
			/// <param name="A">A 6 element column vector with parameters for a second order 2D
			/// polynomial model</param>
			/// <param name="designMatrix">The design matrix</param>
			/// <param name="data">An data array to hold the result</param>
			private void PolynomialSVDModelValues(double[] A, double[,] designMatrix, double[,] data)
			{
				int rows=data.GetLength(0);
				int cols=data.GetLength(1);

				for(int i=0;i<=rows-1;i++)
					for(int j=0;j<=cols-1;j++)
					{
						// Rows of the design matrix are ordered row-major by pixel, matching
						// PolynomialModelSVDDesignMatrix.
						int offSet=i*cols+j;

						double[] r=new double[6];
						Algebra.GetMatrixRow(designMatrix,r,offSet);
						data[i,j]=Algebra.Product(A,r);
					}
			}

			unsafe private Bitmap FindModel(Bitmap image)
			{
				Size sizeModel=new Size(image.Width/modelUnderSampling,image.Width/modelUnderSampling);

				if(model==Model.None)
					return image;

				if(model==Model.Polynomial)
				{	
					double[][,] data=Image.ToArray(image,modelUnderSampling);
					for(int i=0;i<=data.GetUpperBound(0);i++)
					{
						double[,] A=this.PolynomialModelSVDDesignMatrix(data[i]);
						double[] b=Algebra.MatrixToVector(data[i]);
						double[] a=new double[6];
						// This is a least squares fit of the six polynomial coefficients to the
						// pixel values of one plane.
						Algebra.Solve(A,a,b);
						// The fitted surface overwrites the plane's data before the planes are
						// rebuilt into an image.
						PolynomialSVDModelValues(a,A,data[i]);
					}
					return Image.Resize(Image.FromArray(data),image.Size);
				}
				else if(model==Model.GaussianDarkCenter || model==Model.GaussianLightCenter)
				{
					// The simplex has 8 vertices of 7 parameters: centre x and y, offset,
					// amplitude, and the x², y² and xy coefficients of the exponent.
					double[,] solverPar=new double[8,7];
					double[] solverError=new double[8];
					
					//Build a start simplex
					solverPar[0,0]=0;
					solverPar[0,1]=0;
					solverPar[0,2]=0.1;
					solverPar[0,3]=0.6;
					solverPar[0,4]=0.01;
					solverPar[0,5]=0.01;
					solverPar[0,6]=0.001;
					if(model==Model.GaussianDarkCenter)
					{
						// For a dark centre the start has a high offset and a negative amplitude,
						// so the Gaussian is a dip instead of a peak.
						solverPar[0,2]=0.7;
						solverPar[0,3]=-0.6;
					}
											
					for(int i=1;i<=7;i++)
					{						
						for(int j=0;j<=6;j++)
						{
							// Each extra vertex starts from a shifted copy of the first; the
							// assignments below then move one parameter per vertex so the simplex
							// has volume.
							solverPar[i,j]=2*solverPar[0,j]+0.1;
						}
					}
					
					solverPar[1,0]=0;
					solverPar[2,1]=0;
					solverPar[3,2]=0;
					solverPar[4,3]=-1;
					solverPar[5,4]=0;
					solverPar[6,5]=0;
					solverPar[7,6]=0.001;
					
					double[,] solverPar1=new double[8,7];
					double[]  solverError1=new double[7];
					// 56 is 8×7, the whole simplex. The solver works on the copy, so solverPar
					// keeps the start values.
					Array.Copy(solverPar,solverPar1,56);
								
					Algebra.SolveNonLinearError solverFunction=new Algebra.SolveNonLinearError(this.ModelFitError);
					
					//Set the imageData equal to the scaled image
					Rectangle rect=new Rectangle(0,0,sizeModel.Width,sizeModel.Height);
					if(image.PixelFormat==PixelFormat.Format24bppRgb)
					{
						Bitmap[] planes=new Bitmap[3];
						Image24.Extract extracter=new Image24.Extract();
						extracter.GammaCorrection=false;
						for(int col=0;col<=2;col++)
						{
							extracter.Color=col;
							Bitmap plane=Image.Resize(extracter.Apply(image),sizeModel);
							// Each plane is fitted from the start simplex, not from the previous
							// plane's collapsed one.
							Array.Copy(solverPar,solverPar1,56);

							// ModelFitError reads pixels through this field, so it must stay
							// locked while the solver runs and be unlocked after.
							modelInputData=plane.LockBits(rect,ImageLockMode.ReadOnly,PixelFormat.Format8bppIndexed);
							//Start the model fitting
							Algebra.SolveNonLinear(solverPar1,solverError,5000,solverFunction);
							plane.UnlockBits(modelInputData);
							
							// Row 0 of the simplex is taken as the fitted parameter set.
							Algebra.GetMatrixRow(solverPar1,solverError1,0);
							planes[col]=Image.BlankCopy(plane);
							ModelImage(planes[col],solverError1 ,model);
						}
						Image24.Merge merger=new Image24.Merge();

						return Image.Resize(merger.Apply(planes[0],planes[1],planes[2]),image.Size);
					}
					else
					{
						Bitmap plane=Image.Resize(image,sizeModel);
						
						modelInputData=plane.LockBits(rect,ImageLockMode.ReadOnly,PixelFormat.Format8bppIndexed);
						//Start the model fitting
						Algebra.SolveNonLinear(solverPar1,solverError,5000,solverFunction);
						plane.UnlockBits(modelInputData);
							
						Algebra.GetMatrixRow(solverPar1,solverError1,0);
						Bitmap result=Image.Copy(plane);
						ModelImage(result,solverError1,model);
						return Image.Resize(result,image.Size);
					}
				}
				else // also the model is two overlapping Gaussian functions
				{
					// The two-Gaussian model has 11 parameters, so the simplex has 12 vertices.
					// The second Gaussian shares the centre and adds an amplitude and three
					// exponent coefficients.
					double[,] solverPar=new double[12,11];
					double[] solverError=new double[12];
					
					//Build a start simplex
					solverPar[0,0]=0;
					solverPar[0,1]=0;
					solverPar[0,2]=0.1;
					solverPar[0,3]=0.6;
					solverPar[0,4]=0.01;
					solverPar[0,5]=0.01;
					solverPar[0,6]=0.001;
					solverPar[0,7]=0.2;
					solverPar[0,8]=0.001;
					solverPar[0,9]=0.001;
					solverPar[0,10]=0.0001;
					if(model==Model.GaussiansDarkCenter)
					{
						solverPar[0,2]=0.7;
						solverPar[0,3]=-0.4;
						solverPar[0,7]=-0.4;
					}

						
					for(int i=1;i<=11;i++)
					{						
						for(int j=0;j<=10;j++)
						{
							solverPar[i,j]=2*solverPar[0,j]+0.1;
						}
					}
					
					solverPar[1,0]=0;
					solverPar[2,1]=0;
					solverPar[3,2]=0;
					solverPar[4,3]=-1;
					solverPar[5,4]=0;
					solverPar[6,5]=0;
					solverPar[7,6]=0.001;
					solverPar[8,7]=-1;
					solverPar[9,8]=0;
					solverPar[10,9]=0;
					solverPar[11,10]=0.001;
					
					double[,] solverPar1=new double[12,11];
					double[]  solverError1=new double[11];
					// 132 is 12×11, the whole simplex.
					Array.Copy(solverPar,solverPar1,132);
								
					Algebra.SolveNonLinearError solverFunction=new Algebra.SolveNonLinearError(this.ModelFitError);
					
					//Set the imageData equal to the scaled image
					Rectangle rect=new Rectangle(0,0,sizeModel.Width,sizeModel.Height);
					if(image.PixelFormat==PixelFormat.Format24bppRgb)
					{
						Bitmap[] planes=new Bitmap[3];
						Image24.Extract extracter=new Image24.Extract();
						extracter.GammaCorrection=false;
						for(int col=0;col<=2;col++)
						{
							extracter.Color=col;
							Bitmap plane=Image.Resize(extracter.Apply(image),sizeModel);
							// Each plane is fitted from the start simplex, not from the previous
							// plane's collapsed one.
							Array.Copy(solverPar,solverPar1,132);

							modelInputData=plane.LockBits(rect,ImageLockMode.ReadOnly,PixelFormat.Format8bppIndexed);
							//Start the model fitting
							Algebra.SolveNonLinear(solverPar1,solverError,5000,solverFunction);
							plane.UnlockBits(modelInputData);
							
							Algebra.GetMatrixRow(solverPar1,solverError1,0);
							planes[col]=Image.BlankCopy(plane);
							ModelImage(planes[col],solverError1 ,model);
						}
						Image24.Merge merger=new Image24.Merge();

						return Image.Resize(merger.Apply(planes[0],planes[1],planes[2]),image.Size);
					}
					else
					{
						Bitmap plane=Image.Resize(image,sizeModel);
						
						modelInputData=plane.LockBits(rect,ImageLockMode.ReadOnly,PixelFormat.Format8bppIndexed);
						//Start the model fitting
						Algebra.SolveNonLinear(solverPar1,solverError,5000,solverFunction);
						plane.UnlockBits(modelInputData);
							
						Algebra.GetMatrixRow(solverPar1,solverError1,0);
						Bitmap result=Image.Copy(plane);
						ModelImage(result,solverError1,model);
						return Image.Resize(result,image.Size);
					}
				}
			}

			unsafe private void ModelImage(Bitmap image,double[] par, Model model)
			{
				int x;
				double nx;
				double ny;
				byte* rRow;
				double results;

				Rectangle rect=new Rectangle(0,0,image.Width,image.Height);
				BitmapData data=image.LockBits(rect,ImageLockMode.ReadWrite,PixelFormat.Format8bppIndexed);

				byte *p=(byte*) data.Scan0.ToPointer();

				for(int y=0;y<data.Height;y++)
				{
					rRow=(p+y*data.Stride);
					// Coordinates are normalised to -1..1 the same way as in ModelFitError, so
					// parameters fitted there apply here.
					ny=(2.0*y/data.Height-1);
					for(x=0;x<data.Width;x++)
					{
						nx=(2.0*x/data.Width-1);
						results=ModelValue(nx,ny,par,model);
						*rRow=Image.ToByte(results*255);
						rRow++;
					}
				}

				image.UnlockBits(data);
			}

			unsafe private double ModelFitError(double[] par)
			{
				int x;
				double nx;
				double ny;
				byte* rRow;
				BitmapData imageInputData=this.modelInputData;
				double results=0;

				byte *p=(byte*) imageInputData.Scan0.ToPointer();

				for(int y=0;y<imageInputData.Height;y++)
				{
					rRow=(p+y*imageInputData.Stride);
					ny=(2.0*y/imageInputData.Height-1);
					for(x=0;x<imageInputData.Width;x++)
					{
						nx=(2.0*x/imageInputData.Width-1);
						// This is the sum of squared differences between the model and the pixels
						// scaled to 0..1. It assumes an 8-bit plane with one byte per pixel.
						results=results+Math.Pow(ModelValue(nx,ny,par,model)-*rRow/255d,2);
						rRow++;
					}
				}
				return results;
			}
			private double ModelValue(double x,double y,double[] par,Model model)
			{
				double res=0;
				switch(model) 
				{
					case Model.Polynomial:
						// This is the second order polynomial in factored form, with the same
						// coefficient order as the design matrix columns.
						res=par[0]+x*(par[1]+par[3]*x+par[5]*y)+y*(par[2]+par[4]*y);
						break;
					case Model.GaussianLightCenter:
					case Model.GaussianDarkCenter:
					{
						double dx=x-par[0];
						double dy=y-par[1];
						// The xy term allows a tilted elliptical Gaussian centred at (par[0],
						// par[1]).
						res=par[2]+par[3]*Math.Exp(-(par[4]*Math.Pow(dx,2)+par[5]*Math.Pow(dy,2)+par[6]*dx*dy));
					}
						break;
					case Model.GaussiansLightCenter:
					case Model.GaussiansDarkCenter:
					{
						double dx=x-par[0];
						double dy=y-par[1];
						res=par[2]+par[3]*Math.Exp(-(par[4]*Math.Pow(dx,2)+par[5]*Math.Pow(dy,2)+par[6]*dx*dy))+par[7]*Math.Exp(-(par[8]*Math.Pow(dx,2)+par[9]*Math.Pow(dy,2)+par[10]*dx*dy));
					}
						break;
					default:
						// Any other model value gives 0 everywhere.
						break;
				} 
				return res;
			}

			#endregion

		}
	}
}
