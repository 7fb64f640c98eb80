// The renvaRio host example: plays the phone's part on this machine, starts the app with the saved
// settings (Preferences, see README) and prints the page shown and the menu entries.
using DORVOLIO.Models;
using renvaRio.Host;
using renvaRio.Views;
using System;
using System.Collections.Generic;
using Xamarin.Forms;

Phone.Start();
var app = new renvaRio.App();
Phone.LoadApplication(app);
// The app's start goes on in the background: the shop's settings, or the alert that the database
// can't be reached (SqlClient gives up on a closed port after about 15 s).
Phone.WaitFor(() => renvaRio.App.cfgs != null || Phone.Dialogs.Count > 0, 40000);
var main = (MainPage)app.MainPage;
Console.WriteLine("page: " + ((NavigationPage)main.Detail).CurrentPage.GetType().Name);
var menu = main.Master.FindByName<ListView>("ListViewMenu");
foreach (HomeMenuItem item in (List<HomeMenuItem>)menu.ItemsSource)
    Console.WriteLine($"menu: {item.Title} ({item.Id})");
