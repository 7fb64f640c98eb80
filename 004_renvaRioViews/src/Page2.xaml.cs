/*
 * Code-behind for a Xamarin.Forms page that pushes other pages by type, reads the device location,
 * and wires test buttons to static calls. Navigation requests arrive three ways: bound to
 * NavigateCommand, sent through MessagingCenter, or as a type name in a button's CommandParameter.
 * Each path creates the page with Activator.CreateInstance and pushes it onto the navigation
 * stack. ShowStepper can swap the XAML content for a stepper and label built in code, and the two
 * share the label field.
 */
using System;
using System.Linq;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;
using System.Windows.Input;
using Xamarin.Essentials;
using renvaRio.ViewModels;

namespace renvaRio.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class Page2 : ContentPage
    {
        public ICommand NavigateCommand { get; private set; }
        public Page2()
        {
            InitializeComponent();

            // Command<Type> expects the bound CommandParameter to be a Type; the type must derive
            // from Page and have a public parameterless constructor.
            NavigateCommand = new Command<Type>(async (Type pageType) =>
            {
                Page p = (Page)Activator.CreateInstance(pageType);

                await Navigation.PushAsync(p);
            });

            // Set after NavigateCommand is assigned: the property raises no change notification,
            // so bindings made earlier would read null and keep it.
            BindingContext = this;

            // Lets testViewModel request navigation by sending a Type under "Hi"; the type must
            // have a public parameterless constructor and derive from Page, or CreateInstance or
            // the cast throws. The subscription is never removed.
            MessagingCenter.Subscribe<testViewModel, Type>(this, "Hi", async (sender, arg) =>
            {
                Page p = (Page)Activator.CreateInstance(arg);
                await Navigation.PushAsync(p);
            });


        }

        void ButtonFechar_Click(Object sender, EventArgs e)
        {
        }



        void PressMeButton_Pressed(object sender, EventArgs args)
        {
            (sender as Button).Text = "You pressed me!";
        }

        void PressMeButton_Clicked(object sender, EventArgs args)
        {
            (sender as Button).Text = "I was just clicked!";
        }

        async void OnCalculatorClicked(object sender, EventArgs e)
        {
            // Runs synchronously to completion before the calculator page is pushed.
            DORVOLIO.测试.测试数据连接();
            await Navigation.PushAsync(new renvaRio.Views.CalculatorGridXAML { BindingContext = null });
        }
        void OnTestPrintClicked(object sender, EventArgs e)
        {
            DORVOLIO.测试.测试网络打印机();
        }

        void OnGPSClicked(object sender, EventArgs e)
        {
            OnGPS();
        }
        //获取Gps信息
        async void OnGPS()
        {
            try
            {
                // The cached fix can be null, for example before any location has been obtained;
                // that case falls through to a fresh request below.
                var location = await Geolocation.GetLastKnownLocationAsync();

                if (location != null)
                {
                    Console.WriteLine($"Latitude: {location.Latitude}, Longitude: {location.Longitude}, Altitude: {location.Altitude}");

                    await DisplayAlert("LastKnownLocation GPS", $"Latitude: {location.Latitude}, Longitude: {location.Longitude}, Altitude: {location.Altitude}", "OK");
                    // The mock-provider check happens only for a cached fix, and the Yes/No answer
                    // is only written to the console.
                    if(location.IsFromMockProvider )
                    {
                        System.Console.WriteLine("location is from a mock provider");
                        var action = await this.DisplayAlert("模拟位置?", "location is from a mock provider?", "Yes", "No");
                        Console.WriteLine("Save data: " + action.ToString ());

                    }
                }
                else
                {
                    // Medium accuracy requests a new fix instead of the cached one.
                    location = await Geolocation.GetLocationAsync(new GeolocationRequest(GeolocationAccuracy.Medium));
                    if (location != null)
                    {
                        Console.WriteLine($"Latitude: {location.Latitude}, Longitude: {location.Longitude}, Altitude: {location.Altitude}");
                        // DisplayActionSheet returns the text of the chosen button, for example
                        // "Email" or "Cancel"; here it is only logged.
                        string action = await this.DisplayActionSheet("GPS" + $"Latitude: {location.Latitude}, Longitude: {location.Longitude}, Altitude: {location.Altitude}", "Cancel", null, "Email", "Twitter", "Facebook");
                        System.Console.WriteLine("Action: " + action);
                    }
                }


            }
            catch (FeatureNotSupportedException fnsEx)
            {
                // The specific Essentials exceptions must be caught before the general Exception,
                // or that clause would take them all.
                await DisplayAlert("GPS not supported on device", fnsEx.Message, "OK");
            }
            catch (FeatureNotEnabledException fneEx)
            {
                // Handle not enabled on device exception
                await DisplayAlert("GPS not enabled on device", fneEx.Message, "OK");
            }
            catch (PermissionException pEx)
            {
                // Handle permission exception
                await DisplayAlert("GPS have not permission", pEx.Message, "OK");
            }
            catch (Exception ex)
            {
                // Unable to get location
                await DisplayAlert("GPS Unable to get location", ex.Message, "OK");
            }
        }


        Label label;
        /// <summary>
        /// Relies on ShowStepper having assigned label first; before that, label is null and this throws.
        /// </summary>
        void OnStepperValueChanged(object sender, ValueChangedEventArgs e)
        {
            // F1 prints one decimal place, so a value of 12 shows as "Stepper value is 12.0".
            label.Text = string.Format("Stepper value is {0:F1}", e.NewValue);
        }

        void ShowStepper()
        {
            // With steps of 6 from 0 to 36, the stepper offers seven values: 0, 6, 12, 18, 24, 30
            // and 36.
            var stepper = new Stepper
            {
                Value = 0,
                Minimum = 0,
                Maximum = 36,
                Increment = 6,
                HorizontalOptions = LayoutOptions.Center,
                VerticalOptions = LayoutOptions.CenterAndExpand
            };
            // The handler writes to label, so the field must be assigned before the first value
            // change.
            stepper.ValueChanged += OnStepperValueChanged;

            label = new Label
            {
                Text = string.Format("Stepper value is {0:F1}", stepper.Value),
                FontSize = Device.GetNamedSize(NamedSize.Large, typeof(Label)),
                HorizontalOptions = LayoutOptions.Center,
                VerticalOptions = LayoutOptions.CenterAndExpand
            };

            // Device.OnPlatform picks the iOS, Android and Windows Phone values in that order, so
            // only iOS gets 20 units of top padding.
            Padding = new Thickness(10, Device.OnPlatform(20, 0, 0), 10, 5);
            // Replaces the whole XAML-built content of the page.
            Content = new StackLayout
            {
                Children = {
                    new Label{Text="Stepper", FontSize = Device.GetNamedSize(NamedSize.Large, typeof(Label)),HorizontalOptions = LayoutOptions.Center },
                    stepper,
                    label,
                }
            };
        }

        async void Button_Clicked(object sender, EventArgs e)
        {
            // CommandParameter holds either the literal "GPS" or a type name.
            string pageName = (sender as Button).CommandParameter.ToString();

            if (pageName == "GPS")
            {
                OnGPS();
            }
            else
            {
                // Type.GetType needs a namespace-qualified name, such as
                // renvaRio.Views.CalculatorGridXAML, for a type in this assembly or the core
                // library; otherwise it returns null and CreateInstance throws.
                Type pageType = Type.GetType(pageName);
                await Navigation.PushAsync(Activator.CreateInstance(pageType) as Page);
            }
        }
    }
}
