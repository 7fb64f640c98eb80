/*
 * Captures a signature: one button exports the drawing as a PNG stream, logs its byte length and
 * keeps the strokes, and the other button puts those saved strokes back on the pad.
 */
using System;
using System.Collections.Generic;
using System.IO;
using SignaturePad.Forms;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace renvaRio.Views.Functions
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class SignaturePadPage : ContentPage
    {
        /// <summary>
        /// Stays null until Button_Clicked has run at least once.
        /// </summary>
        IEnumerable<IEnumerable<Point>> strokes;

        public SignaturePadPage()
        {
            InitializeComponent();
        }
        private async void Button_Clicked(object sender, EventArgs e)
        {
            Stream imgStr = await signatureView.GetImageStreamAsync(SignatureImageFormat.Png, true, true);
            // A null stream is logged as length 0.
            Console.WriteLine("签名长度"+(imgStr?.Length ?? 0).ToString());
            imgStr?.Dispose();
            strokes = signatureView.Strokes;

        }

        private void Button2_Clicked(object sender, EventArgs e)
        {
            signatureView.Strokes = strokes;
        }
    }
}
