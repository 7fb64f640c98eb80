/*
 * Lets the user attach a remark to the order given as the page's BindingContext and then either
 * save it or finish the order. OnAppearing reads the order ID, and both button handlers use that
 * ID to replace the remark, call FinOrders, close the page and send a MessagingCenter message.
 */
using DORVOLIO;
using DORVOLIO.Models;
using DORVOLIO.ViewModels;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace renvaRio.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class OrderFinPage : ContentPage
    {
        /// <summary>
        /// Stays 0 until OnAppearing copies it from the bound order.
        /// </summary>
        public int New_OrderID;
        Order ContextOrder;
        public OrderFinPage()
        {
            InitializeComponent();

            SaveRemark.Clicked += async (sender, e) =>
            {
                DORVOLIO.Orders.ReplaceRemark(New_OrderID.ToString(), Remark.Text, "", "");
                // The only difference from FinishOrder's call is the second argument, false here.
                DORVOLIO.Orders.FinOrders(New_OrderID,false,true,"Cash","Dinero.", 2,"",false);

                await Navigation.PopAsync();
                // Sent after the page is popped, with the order ID as payload.
                MessagingCenter.Send(this, "Refresh", New_OrderID);
            };

            FinishOrder.Clicked += async (sender, e) =>
            {
                DORVOLIO.Orders.ReplaceRemark(New_OrderID.ToString(), Remark.Text, "","");
                DORVOLIO.Orders.FinOrders(New_OrderID,true,true,"Cash","Dinero.", 2,"",false);
                App.震动();
                // Unlike SaveRemark, the message is sent before the page is popped.
                MessagingCenter.Send(this, "FinOrders", New_OrderID);

                await Navigation.PopAsync();
            };
        }
        protected override void OnAppearing()
        {
            base.OnAppearing();

            // A BindingContext that is not an Order throws here. A null one throws on the next
            // line.
            ContextOrder = (Order)BindingContext;
            New_OrderID = ContextOrder.OrderID;
        }
    }
}
