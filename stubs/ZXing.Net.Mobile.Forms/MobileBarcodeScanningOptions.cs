// Stand-in for ZXing.Mobile.MobileBarcodeScanningOptions of the ZXing.Net.Mobile packages, which
// no registry here serves: the options the app sets. Only PossibleFormats is read, for the format
// of the code the scanner page reports.
using System.Collections.Generic;

namespace ZXing.Mobile
{
    public class MobileBarcodeScanningOptions
    {
        public bool AutoRotate { get; set; }

        public bool UseFrontCameraIfAvailable { get; set; }

        public bool TryHarder { get; set; }

        public List<BarcodeFormat> PossibleFormats { get; set; }
    }
}
