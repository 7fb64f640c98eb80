/*
 * Collects a greeting string into Greetings for each "Hi" message that SearchPage sends, so a
 * bound list can show them as they arrive.
 */
using Xamarin.Forms;
using System.Collections.ObjectModel;

namespace renvaRio.MsgCenter
{
    public class MainPageViewModel
    {
        public ObservableCollection<string> Greetings { get; set; }

        public MainPageViewModel()
        {
            Greetings = new ObservableCollection<string>();

            //接收Hi消息
            MessagingCenter.Subscribe<Views.SearchPage>(this, "Hi", 
                (sender) => {
                Greetings.Add("Hi");
            });

            //接受带Name参数的Hi消息
            MessagingCenter.Subscribe<Views.SearchPage, string>(this, "Hi", 
                (sender, arg) => {
                // Both subscriptions share the key "Hi", but MessagingCenter also matches on
                // argument type. A message sent with a string adds "Hi {name}", and one sent
                // without it adds plain "Hi".
                Greetings.Add($"Hi {arg}");
            });
        }
    }
}
