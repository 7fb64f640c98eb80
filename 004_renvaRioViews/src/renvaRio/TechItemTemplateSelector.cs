using Xamarin.Forms;

namespace renvaRio
{
    /// <summary>Text items take the default template; items with a Name take the Xamarin.Forms one.</summary>
    public class TechItemTemplateSelector : DataTemplateSelector
    {
        public DataTemplate DefaultTemplate { get; set; }
        public DataTemplate XamarinFormsTemplate { get; set; }

        protected override DataTemplate OnSelectTemplate(object item, BindableObject container)
        {
            return item is string ? DefaultTemplate : XamarinFormsTemplate;
        }
    }
}
