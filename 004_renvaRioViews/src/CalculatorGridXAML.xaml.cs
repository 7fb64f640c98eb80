/*
 * A four-function calculator: digit buttons build the number in resultText, an operator button
 * stores that number and its symbol, and equals, or a further operator, applies the stored
 * operation to the number now shown. The three fields carry this state from one button handler to
 * the next. Parsing and formatting both use the invariant culture, so '.' stays the decimal point.
 */
using System;
using System.Globalization;
using Xamarin.Forms;
using Xamarin.Forms.Xaml;

namespace renvaRio.Views
{
    [XamlCompilation(XamlCompilationOptions.Compile)]
    public partial class CalculatorGridXAML : ContentPage
    {
        double 第一个数;
        string 运算符 = "";
        /// <summary>
        /// True when the next digit must replace the display rather than extend it; it is set after
        /// an operator, a result or a clear.
        /// </summary>
        bool 新数字 = true;

        public CalculatorGridXAML()
        {
            InitializeComponent();
        }

        void OnDigit(object sender, EventArgs e)
        {
            string 键 = ((Button)sender).Text;
            // A second "." is ignored, so "3.1" followed by "." stays "3.1".
            if (新数字) resultText.Text = 键 == "." ? "0." : 键;
            else if (键 != "." || !resultText.Text.Contains(".")) resultText.Text += 键;
            新数字 = false;
        }

        void OnOperator(object sender, EventArgs e)
        {
            // Chains operations: after 2 + 3, pressing × first shows 5, and 5 becomes the first
            // operand.
            if (!新数字 && 运算符.Length > 0) OnCalculate(sender, e);
            第一个数 = 当前数();
            运算符 = ((Button)sender).Text;
            新数字 = true;
        }

        void OnCalculate(object sender, EventArgs e)
        {
            if (运算符.Length == 0) return;
            double 第二个数 = 当前数();
            // Any symbol other than +, - and × divides, and dividing by zero gives Infinity or
            // NaN, as double division does.
            double 结果 = 运算符 == "+" ? 第一个数 + 第二个数
                : 运算符 == "-" ? 第一个数 - 第二个数
                : 运算符 == "×" ? 第一个数 * 第二个数
                : 第一个数 / 第二个数;
            resultText.Text = 结果.ToString(CultureInfo.InvariantCulture);
            运算符 = "";
            新数字 = true;
        }

        void OnClear(object sender, EventArgs e)
        {
            resultText.Text = "0";
            运算符 = "";
            新数字 = true;
        }

        double 当前数() => double.Parse(resultText.Text, CultureInfo.InvariantCulture);
    }
}
