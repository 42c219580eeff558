// Stand-in for WpfAnimatedGif: an Image shows a GIF's frames one by one on a timer, AnimatedSource
// and AutoStart and RepeatBehavior set from XAML, AnimationLoaded raised once the frames are
// decoded, and a controller to play, pause and follow the frames.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;
using System.Windows.Threading;

[assembly: XmlnsDefinition("http://wpfanimatedgif.codeplex.com", "WpfAnimatedGif")]

namespace WpfAnimatedGif
{
    public static class ImageBehavior
    {
        public static readonly DependencyProperty AnimatedSourceProperty = DependencyProperty.RegisterAttached(
            "AnimatedSource", typeof(ImageSource), typeof(ImageBehavior), new PropertyMetadata(null, AnimatedSourceChanged));

        public static readonly DependencyProperty AutoStartProperty = DependencyProperty.RegisterAttached(
            "AutoStart", typeof(bool), typeof(ImageBehavior), new PropertyMetadata(true));

        public static readonly DependencyProperty RepeatBehaviorProperty = DependencyProperty.RegisterAttached(
            "RepeatBehavior", typeof(RepeatBehavior), typeof(ImageBehavior), new PropertyMetadata(RepeatBehavior.Forever));

        private static readonly DependencyProperty AnimationControllerProperty = DependencyProperty.RegisterAttached(
            "AnimationController", typeof(ImageAnimationController), typeof(ImageBehavior), new PropertyMetadata(null));

        public static readonly RoutedEvent AnimationLoadedEvent = EventManager.RegisterRoutedEvent(
            "AnimationLoaded", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ImageBehavior));

        public static ImageSource GetAnimatedSource(Image image) => (ImageSource)image.GetValue(AnimatedSourceProperty);
        public static void SetAnimatedSource(Image image, ImageSource value) => image.SetValue(AnimatedSourceProperty, value);
        public static bool GetAutoStart(Image image) => (bool)image.GetValue(AutoStartProperty);
        public static void SetAutoStart(Image image, bool value) => image.SetValue(AutoStartProperty, value);
        public static RepeatBehavior GetRepeatBehavior(Image image) => (RepeatBehavior)image.GetValue(RepeatBehaviorProperty);
        public static void SetRepeatBehavior(Image image, RepeatBehavior value) => image.SetValue(RepeatBehaviorProperty, value);
        public static void AddAnimationLoadedHandler(Image image, RoutedEventHandler handler) => image.AddHandler(AnimationLoadedEvent, handler);
        public static void RemoveAnimationLoadedHandler(Image image, RoutedEventHandler handler) => image.RemoveHandler(AnimationLoadedEvent, handler);

        public static ImageAnimationController GetAnimationController(Image image) => (ImageAnimationController)image.GetValue(AnimationControllerProperty);

        private static void AnimatedSourceChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var image = (Image)d;
            GetAnimationController(image)?.Pause();
            if (!(e.NewValue is BitmapSource source))
            {
                image.SetValue(AnimationControllerProperty, null);
                return;
            }
            var decoder = BitmapDecoder.Create(new Uri(source.ToString(), UriKind.RelativeOrAbsolute), BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
            var controller = new ImageAnimationController(image, decoder.Frames, GetRepeatBehavior(image));
            image.SetValue(AnimationControllerProperty, controller);
            image.Dispatcher.BeginInvoke(new Action(() =>
            {
                image.RaiseEvent(new RoutedEventArgs(AnimationLoadedEvent, image));
                if (GetAutoStart(image)) controller.Play();
            }), DispatcherPriority.Loaded);
        }
    }

    public class ImageAnimationController
    {
        private readonly Image _image;
        private readonly System.Collections.Generic.IList<BitmapFrame> _frames;
        private readonly DispatcherTimer _timer;
        private readonly bool _once;

        internal ImageAnimationController(Image image, System.Collections.Generic.IList<BitmapFrame> frames, RepeatBehavior repeat)
        {
            _image = image;
            _frames = frames;
            // Only a count of 1 or less stops after one pass here; any other RepeatBehavior, such
            // as 3x, loops forever, whereas WpfAnimatedGif plays the given count.
            _once = repeat.HasCount && repeat.Count <= 1;
            // Every frame is shown for a fixed 100 ms here, unlike WpfAnimatedGif, which takes
            // each frame's delay from the GIF's own metadata.
            _timer = new DispatcherTimer(TimeSpan.FromMilliseconds(100), DispatcherPriority.Render, (s, e) => Next(), image.Dispatcher);
            _timer.Stop();
            image.Source = frames[0];
        }

        public event EventHandler CurrentFrameChanged;

        public int FrameCount => _frames.Count;
        public int CurrentFrame { get; private set; }
        public bool IsPaused => !_timer.IsEnabled;
        public bool IsComplete => _once && CurrentFrame == FrameCount - 1;

        public void Play()
        {
            if (!IsComplete) _timer.Start();
        }

        public void Pause() => _timer.Stop();

        private void Next()
        {
            CurrentFrame = (CurrentFrame + 1) % FrameCount;
            // Frames are shown as decoded, each on its own, unlike WpfAnimatedGif, which draws
            // partial frames over the earlier ones by their disposal method.
            _image.Source = _frames[CurrentFrame];
            if (IsComplete) _timer.Stop();
            CurrentFrameChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
