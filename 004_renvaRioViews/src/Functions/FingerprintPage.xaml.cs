/*
 * Runs one fingerprint check as soon as the page is built and writes the outcome to LabelResult
 * and to the console. The constructor starts the async check without awaiting it, so construction
 * finishes while the prompt is still pending. The check method then maps the returned status to
 * one of four label texts.
 */
using Plugin.Fingerprint;
using Plugin.Fingerprint.Abstractions;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace renvaRio.Views.Functions
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class FingerprintPage : ContentPage
    {
        public FingerprintPage()
        {
            InitializeComponent();

            // Not awaited, so the label is only filled in once the user answers the prompt.
            FingerprintTest();
        }

        private async void FingerprintTest()
        {
            // The string is the reason text shown in the system prompt; nothing below runs until
            // the user responds or the check ends.
            var result = await CrossFingerprint.Current.AuthenticateAsync("验证你的指纹 /r/n Prove you have fingers!");

            // Authenticated is only true with a successful status; the fallback and a failed check
            // reach their branches below by their status, and any other result shows as cancelled.
            if (result.Authenticated || result.Status == FingerprintAuthenticationResultStatus.FallbackRequested
                || result.Status == FingerprintAuthenticationResultStatus.Failed)
            {
                if (result.Status == FingerprintAuthenticationResultStatus.Succeeded)
                {
                    LabelResult.Text = "验证成功";
                }
                else if (result.Status == FingerprintAuthenticationResultStatus.FallbackRequested)
                {
                    LabelResult.Text = "用户选择输入密码";
                }
                else
                {
                    // Only Failed reaches here, and it is shown by its enum name.
                    LabelResult.Text = "验证结果 " + result.Status.ToString();
                }
            }
            else
            {
                LabelResult.Text = "取消验证";
            }
            // The raw status is logged for every outcome, including the cancelled branch.
            Console.WriteLine("验证你的指纹 : " + result.Status.ToString());
        }
    }
}
