using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using System.Windows.Media;
using System.Windows.Shapes;
using System.Windows;
using System;
using OUTPUT___FrequencyVisualizer.Helper;
using System.Windows.Threading;

namespace OUTPUT___FrequencyVisualizer.Controls
{
	/// <summary>
	/// Provides a periode control
	/// </summary>
	public partial class Periode : UserControl
	{
		#region Private members -----------------------------------------------
		private int _frequency = 1;
		private bool _useCarrier = false;
		private TimeSpan _animationSpeed = TimeSpan.FromSeconds(2);
		private int _resolution = 20;
		private FrequencyTypes _frequencyType = FrequencyTypes.Sinus;
		private Storyboard _storyboard = new Storyboard();
		private bool _isInitialized = false;
		private DispatcherTimer WaitForPlay = new DispatcherTimer();
		private bool _stop = true;
		#endregion ---------------------------------------------- Private members

		/// <summary>
		/// Identifies the SinusColor dependency property
		/// </summary>
		public static readonly DependencyProperty SinusColorProperty
			= DependencyProperty.Register("SinusColor", typeof(Color), typeof(Periode),
			new PropertyMetadata(Colors.Green, new PropertyChangedCallback(OnSinusColorChanged)));

		/// <summary>
		/// Creates and initializes a new isntance of the Periode class
		/// </summary>
		public Periode()
		{
			// Required to initialize variables
			InitializeComponent();
			
			WaitForPlay.Tick += new EventHandler(WaitForPlay_Tick);
		}

		/// <summary>
		/// Creates and initializes a new isntance of the Periode class
		/// </summary>
		/// <param name="frequency">Frequency of the periode</param>
		/// <param name="frequencyType">Figure type</param>
		/// <param name="useCarrier">If true, the ball will skip a short time</param>
		/// <param name="animationSpeed">Animation time for the whole periode</param>
		/// <param name="resolution">Angle for the calculation of the figure</param>
		public Periode(int frequency, FrequencyTypes frequencyType, bool useCarrier, TimeSpan animationSpeed, int resolution = 30)
			: this()
		{
			// Initialize
			_frequency = frequency;
			_useCarrier = useCarrier;
			_animationSpeed = animationSpeed;
			_resolution = resolution;
			_frequencyType = frequencyType;
		}

		/// <summary>
		/// Initializes the control with the current paramaters
		/// </summary>
		public void Initialize()
		{
			// Is not initzialized
			_isInitialized = false;
			
			// Stop the animation
			_storyboard.Stop();

			// Clear the animation storyboard
			_storyboard.Children.Clear();
			
			// Clear the surface
			CleanSurface();

			//Initialize the storyboard with animations
			InitializeStoryboard();

			// Adjust geometry
			ForceResize();
			
			// Now, we are done with initializing
			_isInitialized = true;
		}

		/// <summary>
		/// Forces the geometry to resize
		/// </summary>
		public void ForceResize()
		{
			if (VisualTreeHelper.GetParent(this) != null)
			{
				DependencyObject parent = VisualTreeHelper.GetParent(this);
				if (parent is Grid)
					ScaleStoryboardGeometry(new Size(ActualWidth, ActualHeight));

			}
		}

		/// <summary>
		/// Plays the animation
		/// </summary>
		public void Play()
		{
			Initialize();

			_stop = false;

			DependencyObject parent = VTreeHelper.GetTopParent(this);
			if (parent is Window)
			{
				// Show the dot containers
				foreach (var item in LayoutRoot.Children)
				{
					if (item is Canvas)
						((Canvas)item).Visibility = System.Windows.Visibility.Visible;
				}

				_storyboard.Begin();
			}
			else
			{
				WaitForPlay.Interval = TimeSpan.FromSeconds(1);
				WaitForPlay.Start();

			}
		}

		/// <summary>
		/// Stops the animation
		/// </summary>
		public void Stop()
		{
		
			if (_storyboard == null || _stop)
				return;

			_stop = true;

			// Stop waiting for play
			WaitForPlay.Stop();

			// Stop the animation
			_storyboard.Stop();
		}

		/// <summary>
		/// Gets a boolean that indicates if the animation is still running
		/// </summary>
		public bool IsRunning
		{
			get { return !_stop; }
		}

		/// <summary>
		/// Gets the animation color
		/// </summary>
        public Color SinusColor
        {
            get { return (Color)GetValue(SinusColorProperty); }
            set { SetValue(SinusColorProperty, value); }
        }

		/// <summary>
		/// Updates the color
		/// </summary>
		private static void OnSinusColorChanged(object sender, DependencyPropertyChangedEventArgs args)
        {
			Periode control = (Periode)sender;
		
			foreach (UIElement item in control.LayoutRoot.Children)
			{
				if (item is Ellipse)
				{
					((Ellipse)item).Fill = new SolidColorBrush((Color)args.NewValue);
				}
				if (item is Path)
				{
					((Path)item).Fill = new SolidColorBrush((Color)args.NewValue);
				}
			}			
        }

		/// <summary>
		/// Gets if the periode control is fully initialized
		/// </summary>
		public bool IsInitialized
		{
			get { return _isInitialized; }
		}

		/// <summary>
		/// Gets or sets the frequency of the surface
		/// </summary>
		public int Frequency
		{
			get { return _frequency; }
			set 
			{ 
				// Set the new frequency
				if (value < 1)
				{
					_frequency = 1;
				}
				else
				{
					_frequency = value; 
				}

				// Optimize the resolution automatically:
				if (value <= 3)
				{
					// Low frequency requires high resolution for animating a smooth flow
					_resolution = 10;
				}
				else if (value >= 4 && value <= 10)
				{
					// Medium frequency requires medium resolution for smooth flow with
					// good performance
					_resolution = 15;
				}
				else if (value >= 11 && value <= 30)
				{
					_resolution = 20;
				}
				else
				{
					// High frequency requires low resolution for animated smooth flow
					_resolution = 30;
				}
			}
		}

		/// <summary>
		/// Gets or sets carrier property: If true, the animation
		/// shows carries after each cycle
		/// </summary>
		public bool UseCarrier
		{
			get { return _useCarrier; }
			set { _useCarrier = value; }
		}

		/// <summary>
		/// Gets or sets the animation speed
		/// </summary>
		public TimeSpan AnimationSpeed
		{
			get { return _animationSpeed; }
			set { _animationSpeed = value; }
		}

		/// <summary>
		/// Gets or sets the resolution of the current surface represennation
		/// </summary>
        public int Resolution
        {
            get { return _resolution; }
            set
            {
                if (value < 1)
                {
                    _resolution = 1;
                }
                else
                {
                    _resolution = value;
                }
            }
        }
  
		/// <summary>
		/// Gets or sets the frequency type
		/// </summary>
		public FrequencyTypes FrequencyType
		{
			get { return _frequencyType; }
			set { _frequencyType = value; }
		}

		/// <summary>
		/// Caculates the necessary path figures for a negative sinus
		/// </summary>
		/// <param name="amplitude">Amplitude of the</param>
		/// <param name="frequency"></param>
		/// <param name="resolution"></param>
		/// <returns></returns>
		private List<PathFigure> CalculateNegativeSinus(int amplitude, int frequency, int resolution = 10)
		{
			List<PathFigure> figures = new List<PathFigure>();

			for (int frequencyCounter = 0; frequencyCounter < frequency; frequencyCounter++)
			{
				int last_y = -1;
				int last_x = -1;

				for (int iCount = 0; iCount < 180 + resolution; iCount += resolution)
				{
					double d = 0.00;
					d = Math.Sin(((iCount * 2) * Math.PI / 360));

					d *= amplitude;

					int x = iCount + (frequencyCounter * 360);
					int y = (int)(d + amplitude);

					if (last_y == -1 || last_x == -1)
					{
						last_y = y;
						last_x = x;
					}
					else
					{
						figures.Add(GetFigure(new Point(last_x, last_y), new Point(x, y)));

						last_y = y;
						last_x = x;
					}

				}

				// Ergänze den Rest der Figure
				figures.Add(GetFigure(new Point(last_x, amplitude), new Point(last_x + 180, amplitude)));
			}

			return figures;
		}

		/// <summary>
		/// Caculates the necessary path figures for a positive sinus
		/// </summary>
		/// <param name="amplitude">Amplitude of the</param>
		/// <param name="frequency"></param>
		/// <param name="resolution"></param>
		/// <returns></returns>
		private List<PathFigure> CalculatePositiveSinus(int amplitude, int frequency, int resolution = 10)
		{
			List<PathFigure> figures = new List<PathFigure>();

			for (int frequencyCounter = 0; frequencyCounter < frequency; frequencyCounter++)
			{
				int last_y = -1;
				int last_x = -1;

				// Generate the straight line
				figures.Add(GetFigure(new Point(frequencyCounter * 360, amplitude), new Point(frequencyCounter * 360 + 180, amplitude)));

				for (int iCount = 180; iCount < 360 + resolution; iCount += resolution)
				{
					double d = 0.00;
					d = Math.Sin(((iCount * 2) * Math.PI / 360));

					d *= amplitude;

					int x = iCount + (frequencyCounter * 360); 
					int y = (int)(d + amplitude);

					if (last_y == -1 || last_x == -1)
					{
						last_y = y;
						last_x = x;
					}
                    else
					{
                        figures.Add(GetFigure(new Point(last_x, last_y), new Point(x, y)));

						last_y = y;
						last_x = x;
					}
				}
			}

			return figures;
		}

		/// <summary>
		/// Caculates the necessary path figures for a complete sinus
		/// </summary>
		/// <param name="amplitude">Amplitude of the sinus</param>
		/// <param name="frequency">Frequency of the sinus</param>
		/// <param name="resolution">Calculation resolution</param>
		/// <returns>Path figures to visuaslize this surface</returns>
		private List<PathFigure> CalculateCompleteSinus(int amplitude, int frequency, int resolution = 10)
		{
			if (resolution < 1)
				resolution = 1;

			if (frequency < 1)
				frequency = 1;

			List<PathFigure> figures = new List<PathFigure>();

			for (int frequencyCounter = 0; frequencyCounter < frequency; frequencyCounter++)
			{
				int last_y = -1;
                int last_x = -1;
                int i;
                    for (i = 0; i <= 360; i += resolution)
				{
					double d = 0.00;
					d = Math.Sin(((i * 2) * Math.PI / 360));

					d *= amplitude;

					int x = i + (frequencyCounter * 360);
					int y = (int)(d + amplitude);

					if (last_y == -1 || last_x == -1)
					{
						last_y = y;
						last_x = x;
					}
					else
					{
						figures.Add(GetFigure(new Point(last_x, last_y), new Point(x, y)));

						last_y = y;
						last_x = x;
					}
				
				}
			}

			return figures;
		}

		/// <summary>
		/// Calculates the rectangle frequency path figures
		/// </summary>
		/// <param name="_amplitude">Amplitude of the triangle</param>
		/// <param name="_frequency">Frequency</param>
		/// <param name="_resolution">Resolution</param>
		/// <returns>Path figures</returns>
		private List<PathFigure> CalculateRectangle(int _amplitude, int _frequency, int _resolution)
		{
			List<PathFigure> figures = new List<PathFigure>();

			for (int i = 0; i < _frequency; i++)
			{
				// Startpunkt
				figures.Add(GetFigure(new Point(360 * i, _amplitude), new Point(360 * i, _amplitude * 2)));
				figures.Add(GetFigure(new Point(360 * i, _amplitude * 2), new Point(360 * i + 180, _amplitude * 2)));
				figures.Add(GetFigure(new Point(360 * i + 180, _amplitude * 2), new Point(360 * i + 180, 0)));
				figures.Add(GetFigure(new Point(360 * i + 180, 0), new Point(360 * i + 360, 0)));
				figures.Add(GetFigure(new Point(360 * i + 360, 0), new Point(360 * i + 360, _amplitude)));
			}

			return figures;
		}

		/// <summary>
		/// Calculates the positive rectangle frequency path figures
		/// </summary>
		/// <param name="_amplitude">Amplitude of the triangle</param>
		/// <param name="_frequency">Frequency</param>
		/// <param name="_resolution">Resolution</param>
		/// <returns>Path figures</returns>
		private List<PathFigure> CalculatePositiveRectangle(int _amplitude, int _frequency, int _resolution)
		{
			List<PathFigure> figures = new List<PathFigure>();

			for (int i = 0; i < _frequency; i++)
			{
				// Startpunkt
				figures.Add(GetFigure(new Point(360 * i, _amplitude), new Point(360 * i + 180, _amplitude)));
				figures.Add(GetFigure(new Point(360 * i + 180, _amplitude), new Point(360 * i + 180, 0)));
				figures.Add(GetFigure(new Point(360 * i + 180, 0), new Point(360 * i + 360, 0)));
				figures.Add(GetFigure(new Point(360 * i + 360, 0), new Point(360 * i + 360, _amplitude)));
			}

			return figures;
		}

		/// <summary>
		/// Calculates the negative rectangle frequency path figures
		/// </summary>
		/// <param name="_amplitude">Amplitude of the triangle</param>
		/// <param name="_frequency">Frequency</param>
		/// <param name="_resolution">Resolution</param>
		/// <returns>Path figures</returns>
		private List<PathFigure> CalculateNegativeRectangle(int _amplitude, int _frequency, int _resolution)
		{
			List<PathFigure> figures = new List<PathFigure>();

			for (int i = 0; i < _frequency; i++)
			{
				// Startpunkt
				figures.Add(GetFigure(new Point(360 * i, _amplitude), new Point(360 * i, _amplitude * 2)));
				figures.Add(GetFigure(new Point(360 * i, _amplitude * 2), new Point(360 * i + 180, _amplitude * 2)));
				figures.Add(GetFigure(new Point(360 * i + 180, _amplitude * 2), new Point(360 * i + 180, _amplitude)));
				figures.Add(GetFigure(new Point(360 * i + 180, _amplitude), new Point(360 * i + 360, _amplitude)));
			}

			return figures;
		}

		/// <summary>
		/// Gets a pathfigure from two points
		/// </summary>
		/// <param name="start">Start point</param>
		/// <param name="destination">Destination point</param>
		/// <returns>Resulting path figure</returns>
		private PathFigure GetFigure(Point start, Point destination)
		{
			PathFigure figure = new PathFigure();
			figure.StartPoint = start;

			LineSegment segment = new LineSegment();
			segment.Point = destination;

			figure.Segments.Add(segment);

			return figure;
		}
		
		/// <summary>
		/// Initializes the sinus animation
		/// </summary>
		private void InitializeStoryboard()
		{
			// By default ist the generated sinus surface very large, it fits half into the visible rectangle
			List<PathFigure> figures = new List<PathFigure>();

			// Calculate the surface
			switch (_frequencyType)
			{
				case FrequencyTypes.Sinus:
					figures = CalculateCompleteSinus(100, _frequency, _resolution);
					break;

				case FrequencyTypes.PositiveWave:
					figures = CalculatePositiveSinus(100, _frequency, _resolution);
					break;

				case FrequencyTypes.NegativeWave:
					figures = CalculateNegativeSinus(100, _frequency, _resolution);
					break;

				case FrequencyTypes.Rectangle:
					figures = CalculateRectangle(100, _frequency, _resolution);
					break;

				case FrequencyTypes.PositiveRectangle:
					figures = CalculatePositiveRectangle(100, _frequency, _resolution);
					break;

				case FrequencyTypes.NegativeRectangle:
					figures = CalculateNegativeRectangle(100, _frequency, _resolution);
					break;

				default:
					throw new NotSupportedException("This figure type is not supported");
			}


			// Create the storyboard with the adequate figure
			CreateStoryboard(figures);
		}

		/// <summary>
		/// Creates a storyboard animation with the given surface
		/// </summary>
		/// <param name="figures">Figures to be animated</param>
		private void CreateStoryboard(List<PathFigure> figures)
		{
			// Stop the animation
			_storyboard.Stop();

			// Create the path geometry
			PathGeometry pathGeometry = new PathGeometry(figures);

			// Create the path life surface for the path
			Path path = new Path();
			path.Data = pathGeometry;
			path.HorizontalAlignment = HorizontalAlignment.Stretch;
			path.Opacity = 0.2;
			path.Stroke = new SolidColorBrush(SinusColor);
			LayoutRoot.Children.Add(path);

			// Apply dots along the life surface
			int dotCount = 10; // number of animated dots
			for (int dotCounter = 0; dotCounter < dotCount; dotCounter++)
			{
				ApplyGeometry(pathGeometry, dotCounter, dotCount);
			}
		}

		/// <summary>
		/// Cleans the sinus surface
		/// </summary>
		private void CleanSurface()
		{
			LayoutRoot.Children.Clear();
		}

		/// <summary>
		/// Applys a geometry for a sinus animation
		/// </summary>
		/// <param name="geometry">Path geometry to be used</param>
		/// <param name="offset">Animation offset</param>
		/// <param name="dotCount">Number of dots on the path</param>
		private void ApplyGeometry(PathGeometry geometry, int offset, int dotCount)
		{
			// Create a canvas container for the dot and give it a default location
			Canvas canvasDot = new Canvas();
			canvasDot.Width = 3;
			canvasDot.Height = 3;
			canvasDot.VerticalAlignment = VerticalAlignment.Top;
			canvasDot.HorizontalAlignment = HorizontalAlignment.Left;

			TransformGroup trDotGroup = new TransformGroup();

			TranslateTransform trDot = new TranslateTransform();
			trDot.X = 0;
			trDot.Y = 0;

			trDotGroup.Children.Add(trDot);

			// Add transformation group to container
			canvasDot.RenderTransform = trDotGroup;

			// Create the sinus dot
			Ellipse dot = new Ellipse();
			dot.Fill = new SolidColorBrush(SinusColor);
			dot.Height = 3;
			dot.Width = 3;
			if (offset == 1)
			{
				// The front dot will not get faded
				dot.Opacity = 1;
			}
			else
			{
				// The other dots will get faded
				dot.Opacity = 1 - (double)offset / (double)dotCount;
			}
			dot.VerticalAlignment = VerticalAlignment.Top;
			dot.HorizontalAlignment = HorizontalAlignment.Left;

			TransformGroup trGroup = new TransformGroup();

			TranslateTransform transform = new TranslateTransform();
			transform.X = 0;
			transform.Y = 0;

			trGroup.Children.Add(transform);
			dot.RenderTransform = trGroup;

			// Add a dot to a container
			canvasDot.Children.Add(dot);

			// Add the canvas to the control
			LayoutRoot.Children.Add(canvasDot);

			// Create a animation using the geometry
			DoubleAnimationUsingPath animX = new DoubleAnimationUsingPath();
			animX.PathGeometry = geometry;
			animX.Source = PathAnimationSource.X;

			Storyboard.SetTarget(animX, canvasDot);
			Storyboard.SetTargetProperty(animX, new PropertyPath("(UIElement.RenderTransform).(TransformGroup.Children)[0].(TranslateTransform.X)"));
			animX.Duration = _animationSpeed;
			animX.BeginTime = TimeSpan.FromMilliseconds(offset * 30);
			animX.RepeatBehavior = RepeatBehavior.Forever;

			// Add to animation to storyboard
			_storyboard.Children.Add(animX);

			// Create a animation using the geometry
			DoubleAnimationUsingPath animY = new DoubleAnimationUsingPath();
			animY.PathGeometry = geometry;
			animY.Source = PathAnimationSource.Y;

			Storyboard.SetTarget(animY, canvasDot);
			Storyboard.SetTargetProperty(animY, new PropertyPath("(UIElement.RenderTransform).(TransformGroup.Children)[0].(TranslateTransform.Y)"));
			animY.Duration = _animationSpeed;
			animY.BeginTime = TimeSpan.FromMilliseconds(offset * 30);
			animY.RepeatBehavior = RepeatBehavior.Forever;

			// Add to animation to storyboard
			_storyboard.Children.Add(animY);

			// Add carrier animation
			if (_useCarrier == true)
			{
				DoubleAnimationUsingKeyFrames animCarrier = new DoubleAnimationUsingKeyFrames();
				animCarrier.BeginTime = TimeSpan.FromMilliseconds(0);
				animCarrier.RepeatBehavior = RepeatBehavior.Forever;
				Storyboard.SetTarget(animCarrier, dot);
				Storyboard.SetTargetProperty(animCarrier, new PropertyPath("(UIElement.RenderTransform).(TransformGroup.Children)[0].(TranslateTransform.Y)"));

				//Add a sharp frame
				EasingDoubleKeyFrame startFrame = new EasingDoubleKeyFrame(10, KeyTime.FromTimeSpan(TimeSpan.FromMilliseconds(0)));
				startFrame.EasingFunction = new BounceEase() { Bounces = 0 };
				animCarrier.KeyFrames.Add(startFrame);

				//Add the frame
				EasingDoubleKeyFrame endFrame = new EasingDoubleKeyFrame(-10, KeyTime.FromTimeSpan(TimeSpan.FromMilliseconds(1)));
				endFrame.EasingFunction = new BounceEase() { Bounces = 0 };
				animCarrier.KeyFrames.Add(endFrame);

				// Add the carrier animation to the storyboard
				_storyboard.Children.Add(animCarrier);

			}

			// Set the frame rate of the storyboard
			Timeline.SetDesiredFrameRate(_storyboard, 20);
		}

		/// <summary>
		/// Scales the storyboard geometry to the new size
		/// </summary>
		/// <param name="newSize">Size to be scaled to</param>
		private void ScaleStoryboardGeometry(Size newSize)
		{
			if (_storyboard == null)
				return;

			// Stop the animation if the animation is running
			_storyboard.Stop();

			foreach (var item in LayoutRoot.Children)
			{
				FrameworkElement element = (FrameworkElement)item;
				if(element is Canvas)
				{
					// Hide item
					element.Visibility = System.Windows.Visibility.Collapsed;

					((TranslateTransform)((TransformGroup)element.RenderTransform).Children[0]).X = 100;
					((TranslateTransform)((TransformGroup)element.RenderTransform).Children[0]).Y = 0;
				}
			}

			// Create the surface transformation
			ScaleTransform pathScaleTransform = new ScaleTransform();
			// Scale from 100 (x) to newSize.Width (x)
			double fTemp = (100.0 / (_frequency * 360.0)) * newSize.Width;
			pathScaleTransform.ScaleX = fTemp / 100;
			// Scale from 100 (y) to newSize.Height (y)
			double size = newSize.Height / 100/2;
		    pathScaleTransform.ScaleY = size;

			// Set new scale of the surface
			foreach (Timeline item in _storyboard.Children)
			{
				if (item is DoubleAnimationUsingPath)
				{
					DoubleAnimationUsingPath aniPath = item as DoubleAnimationUsingPath;
					aniPath.PathGeometry.Transform = pathScaleTransform;
				}
			}

			foreach (var item in LayoutRoot.Children)
			{
				Path path = item as Path;

				if (path != null)
					path.Data.Transform = pathScaleTransform;

			}

			// And play again the animation (if needed)
			if (!_stop)
			{
	            if (VTreeHelper.GetTopParent(this) is Window)
	            {
	                WaitForPlay.Stop();

	                // Enable move on animation paths
	                foreach (var item in LayoutRoot.Children)
	                {
	                    FrameworkElement element = (FrameworkElement)item;
	                        
	                    if (element is Canvas)
	                    {
	                        // Show item
	                        element.Visibility = System.Windows.Visibility.Visible;

	                        ((TranslateTransform)((TransformGroup)element.RenderTransform).Children[0]).X = 100;
	                        ((TranslateTransform)((TransformGroup)element.RenderTransform).Children[0]).Y = 0;
	                    }
	                }
	                // Play
	                _storyboard.Begin();
	            }
			}
		}

		/// <summary>
		/// Triggered if the 'waiting for play' stop is over
		/// </summary>
		private void WaitForPlay_Tick(object sender, EventArgs e)
		{
			// Check if the play button is still good
			if (!_stop)
			{
				DependencyObject parent = VTreeHelper.GetTopParent(this);
				if (parent is Window)
				{
					WaitForPlay.Stop();

					// Enable move on animation paths
					foreach (var item in LayoutRoot.Children)
					{
						FrameworkElement element = (FrameworkElement)item;

						if (element is Canvas)
						{
							// Show item
							element.Visibility = System.Windows.Visibility.Visible;

							((TranslateTransform)((TransformGroup)element.RenderTransform).Children[0]).X = 100;
							((TranslateTransform)((TransformGroup)element.RenderTransform).Children[0]).Y = 0;
						}
					}

					// Play
					_storyboard.Begin();
				}
			}
		}


		private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
		{
			// Resize the storyboard geometry to fit the size of the surface
			ScaleStoryboardGeometry(e.NewSize);
		}

	}
}
