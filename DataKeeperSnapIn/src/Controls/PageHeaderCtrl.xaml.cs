using System;
using log4net;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Media.Animation;
using System.Windows.Media;

namespace DorneVik.Controls
{
	/// <summary>
	/// Interaction logic for HeaderCtrl.xaml
	/// </summary>
	public partial class PageHeaderCtrl : UserControl
	{
		private static readonly ILog log = LogManager.GetLogger(typeof(PageHeaderCtrl));

		public PageHeaderCtrl()
		{
			// Must run first, so the XAML resources exist when FindResource looks up the
			// storyboard; FindResource throws if the key is missing.
			InitializeComponent();

			// Start the storyboard animation

			BeginStoryboard(FindResource("TransitionInEffect") as Storyboard);
		}

		public static readonly DependencyProperty ImageProperty = DependencyProperty.Register("Image", typeof(ImageSource), typeof(PageHeaderCtrl));
		public ImageSource Image
		{
			get
			{
				return (ImageSource)GetValue(ImageProperty);
			}
			set
			{
				SetValue(ImageProperty, value);
			}
		}

		protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
		{
			base.OnPropertyChanged(e);

			// As soon as the header text or content change, start the animation, increase the visibility and make the control visible

			if (e.Property == TextProperty)
			{
				// Only a string shows the text element. Any other value, including null, shows the
				// content element instead.
				bool isString = e.NewValue is String;
				text.Visibility = isString ? Visibility.Visible : Visibility.Collapsed;
				content.Visibility = isString ? Visibility.Collapsed : Visibility.Visible;
			}
		}

		/// <summary>
		/// Typed Object so the header can hold either a plain string or arbitrary content.
		/// </summary>
		public static readonly DependencyProperty TextProperty = DependencyProperty.Register("Text", typeof(Object), typeof(PageHeaderCtrl));
		public Object Text
		{
			get
			{
				return GetValue(TextProperty);
			}
			set
			{
				SetValue(TextProperty, value);
			}
		}
	}
}
