/*
 * Edits one order line, the OrderDetails bound as BindingContext, which OnAppearing copies into
 * note before any handler uses it. The plus and minus buttons step the quantity by QuantityPerUnit
 * and send the new total to the server, then call FinOrdersAsync on the same order. Picking a
 * price can prompt for a custom value and checks the [Order Details] table for rows already at
 * that price. An action sheet then lets the user reuse that quantity, keep the old price, reprice
 * the rows, or start a fresh row.
 */
using DORVOLIO;
using DORVOLIO.Models;
using System;
using System.Globalization;
using System.Linq;
using Xamarin.Essentials;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace renvaRio.Views
{

    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class OrdersProductEntryPage : ContentPage
    {
        /// <summary>
        /// Set only in OnAppearing, so the click and picker handlers depend on the page having
        /// appeared first.
        /// </summary>
        OrderDetails note;
        /// <summary>
        /// Kept as text, either "N2"-formatted or typed by the user, and parsed with double.Parse
        /// in the current culture whenever a button is clicked.
        /// </summary>
        string SelectedPrice;
        public OrdersProductEntryPage()
        {
            InitializeComponent();
            // OK and Cancel both just pop the page, because quantity changes are already sent to
            // the server as each button is clicked.
            btnOK.Clicked += async (sender, e) =>
            {
                await Navigation.PopAsync();
            };
            btnCancel.Clicked += async (sender, e) =>
            {
                await Navigation.PopAsync();
            };
            pickerCategory.ItemsSource = App.类别list.ToList();
            pickerStatus.ItemsSource = MarketingNO.状态List;
        }
        protected override void OnAppearing()
        {
            base.OnAppearing();

            note = (OrderDetails)(BindingContext);
            // Loads the image only once, so appearing again does not replace a source that is
            // already set.
            if (PhotoImage.Source == null && note.Image != null)
                PhotoImage.Source = ImageSource.FromStream(() =>
                {
                    return note.Image;
                });
            var ls = note.ToStringList();
            // Adds the current price when it is missing so that SelectedItem below can match it;
            // for example, a price of 12.5 becomes "12.50".
            if (ls.IndexOf(note.价格.ToString("N2")) == -1)
                ls.Add(note.价格.ToString("N2"));
            pickerPrice.ItemsSource = ls;
            // This assignment may raise pickerPrice_SelectedIndexChanged, which returns early
            // because the price equals note.价格.
            pickerPrice.SelectedItem = note.价格.ToString("N2");
            SelectedPrice = note.价格.ToString("N2");
        }

        private async void PressMeButton_Pressed(object sender, EventArgs e)
        {
            await (sender as Button).RelRotateTo(45, 100);
        }

        private async void PressMeButton_Clicked(object sender, EventArgs e)
        {
            Button bt = (Button)sender;
            // int.Parse throws if the quantity entry holds anything that is not an integer.
            var qtyValue = int.Parse(qty.Text);
            int qtyUnit = note.QuantityPerUnit;
            string discount = pickerDiscount.Text;
            double priceValue = double.Parse(SelectedPrice);
            string barcode = note.条码;
            //根据按钮确定值
            switch (bt.Text)
            {
                case "-":
                    if (qtyValue == 0) return; //禁止0以下数量
                    // Min keeps the quantity from going below zero: 3 with a unit of 5 gives 0,
                    // and 12 gives 7.
                    qtyValue -= Math.Min(qtyUnit, qtyValue);
                    break;
                case "+":
                    qtyValue += qtyUnit;
                    break;
            }
            qty.Text = qtyValue.ToString();
            //同步到网络服务器
            await DORVOLIO.Services.销售.商品下单Async(note.OrderID.ToString(), qtyValue, barcode, priceValue, discount);
            await DORVOLIO.Services.销售.FinOrdersAsync(note.OrderID, false); //根据order更新split on已下单
        }

        private async void pickerPrice_SelectedIndexChanged(object sender, EventArgs e)
        {
            SelectedPrice = pickerPrice.SelectedItem.ToString();
            //以下为检查新选价格是否已存在之前的定价
            if (SelectedPrice == "自定价格")
            {
                // The prompt defaults to the current price. A cancelled or empty answer puts the
                // picker back on that price.
                var response = await DisplayPromptAsync("自定价格", null, "OK", "Cancel", note.价格.ToString("N2"), -1, Keyboard.Numeric);
                if (string.IsNullOrEmpty(response))
                {
                    pickerPrice.SelectedItem = note.价格.ToString("N2");
                    return;
                }
                SelectedPrice = response;
            }
            string SQL_BarCode = note.条码;
            int SQL_OrderID = note.OrderID;
            double SQL_UnitPrice = double.Parse(SelectedPrice);
            //点击的价格和当前价格不一致，且此条商品价格为非空
            if (SQL_UnitPrice == note.价格 || note.数量 == 0) return;

            // Sums the quantity of rows with the same order, barcode and new price.
            // InvariantCulture keeps a dot as the decimal separator, and doubling the quotes keeps
            // the barcode inside its literal.
            string SQL_Quiry = String.Format(CultureInfo.InvariantCulture, "Select  sum(Quantity) As QuantityTotal" +
                               "  FROM [Order Details] where OrderID={0} And  BarCode = N'{1}' and UnitPrice={2}", SQL_OrderID, SQL_BarCode?.Replace("'", "''"), SQL_UnitPrice);

            string existingQty = DORVOLIO.MsSQL.SQL_quiry1(SQL_Quiry, true, false);
            if (existingQty.Length > 0)
            {
                // Drops the decimals, so "24.0000" becomes "24".
                existingQty = string.Format("{0:0}", double.Parse(existingQty));
                var choose = await DisplayActionSheet($"如何使用新价格({SelectedPrice})? \r\n(数量:{existingQty})", null, null, "切换到存在的数量", "改为选定价格", "保持原价格", "新开一行");

                switch (choose)
                {
                    case "切换到存在的数量":
                        // Changes only the entry text; nothing is sent to the server until a
                        // button is pressed.
                        qty.Text = existingQty;
                        break;
                    case "保持原价格":
                        pickerPrice.SelectedItem = note.价格.ToString("N2");
                        break;
                    case "改为选定价格":
                        // Moves the rows at the old price to the new one, then updates note and
                        // leaves the page.
                        DORVOLIO.MsSQL.SQL_quiry1(String.Format(CultureInfo.InvariantCulture, "UPDATE [Order Details] SET UnitPrice={0} WHERE BarCode=N'{1}' and OrderID={2} and UnitPrice={3}",
                        SQL_UnitPrice, SQL_BarCode?.Replace("'", "''"), SQL_OrderID, note.价格), false, false);
                        note.价格 = SQL_UnitPrice;
                        await Navigation.PopAsync();
                        break;
                    case "新开一行":
                        qty.Text = "0";
                        break;
                }
            }
            else
            {

                // Offers the same choices except switching, because no existing quantity was
                // found.
                var choose = await DisplayActionSheet($"如何使用新价格({SelectedPrice})?", null, null, "改为选定价格", "保持原价格", "新开一行");
                switch (choose)
                {
                    case "保持原价格":
                        pickerPrice.SelectedItem = note.价格.ToString("N2");
                        break;
                    case "改为选定价格":
                        DORVOLIO.MsSQL.SQL_quiry1(String.Format(CultureInfo.InvariantCulture, "UPDATE [Order Details] SET UnitPrice={0} WHERE BarCode=N'{1}' and OrderID={2} and UnitPrice={3}",
                        SQL_UnitPrice, SQL_BarCode?.Replace("'", "''"), SQL_OrderID, note.价格), false, false);
                        note.价格 = SQL_UnitPrice;
                        await Navigation.PopAsync();
                        break;
                    case "新开一行":
                        qty.Text = "0";
                        break;
                }
            }
        }
    }
}
