/*
 * Code-behind for a page that animates the XAML element pic0 from button handlers and resizes a
 * stack layout with pinch gestures. Handlers that chain awaited steps start each step only when
 * the previous one finishes, and CancelAnimal_Clicked stops whatever is running on pic0.
 */
using System;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace renvaRio.Views.Functions
{
    public partial class AnimationPage : ContentPage
    {
        public AnimationPage()
        {
            InitializeComponent();
        }

        private void PinchUpdated(object sender, PinchGestureUpdatedEventArgs e)
        {
            // The cast requires the pinch recognizer to sit on a StackLayout; on any other view it
            // throws InvalidCastException.
            var view_ = (StackLayout)sender;

            if(e.Status == GestureStatus.Running)//平滑改变、完成、重置不用写
            {
                // Each Running update moves Scale by a fixed 0.1 step in the pinch's direction
                // rather than multiplying by e.Scale.
                if(e.Scale > 1)//放大
                {
                    view_.Scale += 0.1;
                }
                else if(e.Scale < 1)
                {
                    view_.Scale -= 0.1;
                }
            }
        }

        async void RotateTo_Clicked(object sender, EventArgs e)
        {
            await pic0.RotateTo(360, 2000);
            // Resetting to 0 after reaching 360 lets the next click turn a full circle again
            // instead of finding the target already reached.
            pic0.Rotation = 0;
        }
        async void ScaleTo_Clicked(object sender, EventArgs e)
        {
            // The target is an absolute 2, so repeat clicks change nothing until Scale is changed
            // elsewhere.
            await pic0.ScaleTo(2, 2000);
        }

        async void TranslateTo_Clicked(object sender, EventArgs e)
        {
            await pic0.TranslateTo(-100, -100, 1000);
        }
        async void FadeTo_Clicked(object sender, EventArgs e)
        {
            // Forcing opacity to 0 first makes every run fade from invisible to opaque over four
            // seconds.
            pic0.Opacity = 0;
            await pic0.FadeTo(1, 4000);
        }
        async void Batch_Clicked(object sender, EventArgs e)
        {
            await pic0.TranslateTo(-100, 0, 1000);
            await pic0.TranslateTo(-100, -100, 1000);
            await pic0.TranslateTo(100, 100, 2000);
            await pic0.TranslateTo(0, 100, 1000);
            await pic0.TranslateTo(0, 0, 1000);
        }
        async void Batch2_Clicked(object sender, EventArgs e)
        {
            // Ten minutes: 10 × 60 × 1000 = 600000 ms, shared by three concurrent rotations about
            // different axes.
            var Duration_ = (uint)(10 * 60 * 1000);

            await Task.WhenAll(
                 pic0.RotateTo(360 * 307, Duration_),
                 pic0.RotateXTo(360 * 251, Duration_),
                 pic0.RotateYTo(360 * 199, Duration_)
            );
        }
        void CancelAnimal_Clicked(object sender, EventArgs e)
        {
            pic0.CancelAnimations();
        }
        async void EasingAnimal_Clicked(object sender, EventArgs e)
        {
            await pic0.TranslateTo(0, 200, 2000, Easing.BounceIn);
            await pic0.ScaleTo(2, 2000, Easing.CubicIn);
            await pic0.RotateTo(360, 2000, Easing.SinInOut);
            await pic0.ScaleTo(1, 2000, Easing.CubicOut);
            await pic0.TranslateTo(0, -200, 2000, Easing.BounceOut);
        }
    }
}
