/*
 * Three ContentView wrappers that attach gesture recognizers to themselves and move or scale their
 * Content: pinch scales it, pan moves it, and a swipe shifts it by a fixed step. Each handler
 * writes to Content directly, so Content must be set before any gesture arrives. Pinch and pan
 * keep a field between events, so each new gesture continues from where the last one left the
 * content.
 */
using System;
using Xamarin.Forms;

namespace renvaRio.Container
{
    /// <summary>Scales its content by the pinch, around the pinch's origin.</summary>
    public class PinchToZoomContainer : ContentView
    {
        /// <summary>
        /// The scale at the start of the current pinch; each update's change is multiplied by it.
        /// </summary>
        double startScale = 1;

        public PinchToZoomContainer()
        {
            var pinch = new PinchGestureRecognizer();
            pinch.PinchUpdated += (sender, e) =>
            {
                if (e.Status == GestureStatus.Started)
                {
                    startScale = Content.Scale;
                    Content.AnchorX = e.ScaleOrigin.X;
                    Content.AnchorY = e.ScaleOrigin.Y;
                }
                else if (e.Status == GestureStatus.Running)
                {
                    // Each update's e.Scale is the change since the previous update. With a start
                    // scale of 2 and e.Scale of 1.1, the scale grows by 0.2. Math.Max keeps the
                    // content from shrinking below its own size.
                    Content.Scale = Math.Max(1, Content.Scale + (e.Scale - 1) * startScale);
                }
            };
            GestureRecognizers.Add(pinch);
        }
    }

    /// <summary>Moves its content with the pan; the content keeps its place when the pan ends.</summary>
    public class PanContainer : ContentView
    {
        /// <summary>
        /// The translation left by the last finished pan. TotalX and TotalY count from the start of
        /// the current pan, so they are added to these values.
        /// </summary>
        double x, y;

        public PanContainer()
        {
            var pan = new PanGestureRecognizer();
            pan.PanUpdated += (sender, e) =>
            {
                if (e.StatusType == GestureStatus.Running)
                {
                    Content.TranslationX = x + e.TotalX;
                    Content.TranslationY = y + e.TotalY;
                }
                else if (e.StatusType == GestureStatus.Completed)
                {
                    x = Content.TranslationX;
                    y = Content.TranslationY;
                }
            };
            GestureRecognizers.Add(pan);
        }
    }

    /// <summary>Moves its content a step in the direction of each swipe.</summary>
    public class SwipeContainer : ContentView
    {
        public SwipeContainer()
        {
            // Adds one recognizer for each direction, each listening only for the direction it was
            // given.
            foreach (SwipeDirection direction in Enum.GetValues(typeof(SwipeDirection)))
            {
                var swipe = new SwipeGestureRecognizer { Direction = direction };
                swipe.Swiped += (sender, e) =>
                {
                    Content.TranslationX += e.Direction == SwipeDirection.Left ? -100 : e.Direction == SwipeDirection.Right ? 100 : 0;
                    Content.TranslationY += e.Direction == SwipeDirection.Up ? -100 : e.Direction == SwipeDirection.Down ? 100 : 0;
                };
                GestureRecognizers.Add(swipe);
            }
        }
    }
}
