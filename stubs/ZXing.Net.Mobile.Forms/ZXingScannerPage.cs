// Stand-in for ZXing.Net.Mobile.Forms.ZXingScannerPage, whose package no registry here serves: the
// desktop host has no camera, so the "scanned" code is the text the person running the host gives
// in RENVARIO_SCAN_CODE (read when the page appears). When the page appears while IsScanning, it
// reports that code once through OnScanResult, on a worker thread as a camera would, as soon as a
// handler is attached (the app attaches it after pushing the page). The format is the first of the
// options' PossibleFormats, else CODE_128. With no code given nothing is reported and the page
// says "not available".
using System;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;
using ZXing.Mobile;

namespace ZXing.Net.Mobile.Forms
{
    public delegate void ScanResultHandler(Result result);

    public class ZXingScannerPage : ContentPage
    {
        readonly object gate = new object();
        readonly MobileBarcodeScanningOptions options;
        readonly Label status = new Label { HorizontalOptions = LayoutOptions.Center, VerticalOptions = LayoutOptions.Center };
        ScanResultHandler handlers;
        Result pending;

        public ZXingScannerPage(MobileBarcodeScanningOptions options, View customOverlay)
        {
            this.options = options;
            var grid = new Grid();
            grid.Children.Add(status);
            if (customOverlay != null)
                grid.Children.Add(customOverlay);
            Content = grid;
        }

        public bool IsScanning { get; set; } = true;

        public event ScanResultHandler OnScanResult
        {
            add
            {
                lock (gate)
                    handlers += value;
                ReportPending();
            }
            remove
            {
                lock (gate)
                    handlers -= value;
            }
        }

        protected override void OnAppearing()
        {
            base.OnAppearing();
            var code = Environment.GetEnvironmentVariable("RENVARIO_SCAN_CODE");
            if (string.IsNullOrEmpty(code))
            {
                status.Text = "Scanner not available (no RENVARIO_SCAN_CODE given)";
                return;
            }
            status.Text = "Scanning...";
            if (!IsScanning)
                return;
            var format = options?.PossibleFormats?.Count > 0 ? options.PossibleFormats.First() : BarcodeFormat.CODE_128;
            lock (gate)
                pending = new Result(code, null, new ResultPoint[0], format);
            ReportPending();
        }

        void ReportPending()
        {
            Result result;
            ScanResultHandler report;
            lock (gate)
            {
                if (pending == null || handlers == null || !IsScanning)
                    return;
                result = pending;
                report = handlers;
                pending = null;
            }
            Task.Run(() => report(result));
        }
    }
}
