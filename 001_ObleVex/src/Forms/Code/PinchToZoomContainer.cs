/*
 * Lets the user pinch to zoom the wrapped Content, scaling it about the pinch point and panning it
 * so it stays within the container. Each gesture runs Started, then repeated Running updates, then
 * Completed, and the fields carry scale and offset from one gesture to the next.
 */
using System;
using Xamarin.Forms;
using ObleVex.Forms.Extensions;
 
 
namespace ObleVex.Forms.Code {
	public class PinchToZoomContainer : ContentView {
		double currentScale = 1;
		double startScale = 1;
		double xOffset = 0;
		double yOffset = 0;

		public PinchToZoomContainer () {
			var pinchGesture = new PinchGestureRecognizer ();
			pinchGesture.PinchUpdated += OnPinchUpdated;
			GestureRecognizers.Add (pinchGesture);
		}

		void OnPinchUpdated (object sender, PinchGestureUpdatedEventArgs e) {
			if (e.Status == GestureStatus.Started) {
				startScale = Content.Scale;
				// Anchoring at the top-left makes scaling grow right and down, which the
				// translation math below assumes.
				Content.AnchorX = 0;
				Content.AnchorY = 0;
			}
			if (e.Status == GestureStatus.Running) {
				// Scale grows by the gesture's change weighted by the scale at gesture start. For
				// example, startScale 2 and e.Scale 1.1 add 0.2. The scale is never allowed below
				// 1.
				currentScale += (e.Scale - 1) * startScale;
				currentScale = Math.Max (1, currentScale);

				var renderedX = Content.X + xOffset;
				var deltaX = renderedX / Width;
				var deltaWidth = Width / (Content.Width * startScale);
				var originX = (e.ScaleOrigin.X - deltaX) * deltaWidth;

				var renderedY = Content.Y + yOffset;
				var deltaY = renderedY / Height;
				var deltaHeight = Height / (Content.Height * startScale);
				var originY = (e.ScaleOrigin.Y - deltaY) * deltaHeight;

				var targetX = xOffset - (originX * Content.Width) * (currentScale - startScale);
				var targetY = yOffset - (originY * Content.Height) * (currentScale - startScale);

				// Keeps translation between -size*(scale-1) and 0, so the scaled content's left
				// and top edges cannot move inside the container.
				Content.TranslationX = targetX.Clamp (-Content.Width * (currentScale - 1), 0);
				Content.TranslationY = targetY.Clamp (-Content.Height * (currentScale - 1), 0);

				Content.Scale = currentScale;
			}
			if (e.Status == GestureStatus.Completed) {
				xOffset = Content.TranslationX;
				yOffset = Content.TranslationY;
			}
		}
	}
}
