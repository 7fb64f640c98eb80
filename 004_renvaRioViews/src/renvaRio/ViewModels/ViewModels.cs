/*
 * View models for the app's pages, each built on BaseViewModel so that a set property notifies its
 * bindings. The clock starts a one-second timer, the tools model builds its commands, and the
 * search model runs a product query through its command. Navigation requests go out as
 * MessagingCenter "Hi" messages that carry a page type.
 */
using DORVOLIO.Models;
using DORVOLIO.Services;
using System;
using System.Collections.Generic;
using System.Windows.Input;
using Xamarin.Forms;

namespace renvaRio.ViewModels
{
    public class ConfigViewModel : BaseViewModel
    {
        public ConfigViewModel()
        {
            Title = "设置";
        }
    }

    /// <summary>The current time, ticking every second.</summary>
    public class ClockViewModel : BaseViewModel
    {
        DateTime dateTime = DateTime.Now;
        public DateTime DateTime
        {
            get { return dateTime; }
            set { SetProperty(ref dateTime, value); }
        }

        public ClockViewModel()
        {
            // The callback always returns true, so the timer fires again every second.
            Device.StartTimer(TimeSpan.FromSeconds(1), () =>
            {
                DateTime = DateTime.Now;
                return true;
            });
        }
    }

    /// <summary>The tools pages' model: typed characters, a counter, and navigation by "Hi".</summary>
    public class testViewModel : BaseViewModel
    {
        string displayText = "";
        /// <summary>
        /// Null until the first increment; the increment command treats null as 0, so the first
        /// press gives 1.
        /// </summary>
        int? modelUpdateCount;
        public string Pressme => "Press me";
        public string DisplayText
        {
            get { return displayText; }
            set { SetProperty(ref displayText, value); }
        }
        public int? ModelUpdateCount
        {
            get { return modelUpdateCount; }
            set { SetProperty(ref modelUpdateCount, value); }
        }
        public ICommand AddCharCommand { get; }
        public ICommand IncrementLabelCommand { get; }
        public ICommand NavigateCommand { get; }

        public testViewModel()
        {
            // Appends each command parameter: with "12" shown, a parameter of "3" gives "123".
            AddCharCommand = new Command<string>(c => DisplayText += c);
            IncrementLabelCommand = new Command(() => ModelUpdateCount = (ModelUpdateCount ?? 0) + 1);
            // Sends the page type as the message argument, so only "Hi" subscribers that take a
            // Type receive it.
            NavigateCommand = new Command<Type>(pageType => MessagingCenter.Send(this, "Hi", pageType));
        }
    }

    /// <summary>Searches the products by the search bar's text.</summary>
    public class SearchViewModel : BaseViewModel
    {
        List<Products> searchResults = new List<Products>();
        public List<Products> SearchResults
        {
            get { return searchResults; }
            set { SetProperty(ref searchResults, value); }
        }
        public ICommand PerformSearch { get; }

        public SearchViewModel()
        {
            // A null search text is queried as empty. Execute returns before the query ends, and
            // SearchResults is then replaced with a new list, which raises PropertyChanged for the
            // binding.
            PerformSearch = new Command<string>(async text => SearchResults = await 商品.查询Async(text ?? "", App.SettingsItems.ImageSaveToDB));
        }
    }

    /// <summary>Runs the search bar's search command as its text changes.</summary>
    public class TextChangedBehavior : Behavior<SearchBar>
    {
        protected override void OnAttachedTo(SearchBar bindable)
        {
            base.OnAttachedTo(bindable);
            // The handler is removed again in OnDetachingFrom, so the bar holds no handler once
            // the behavior leaves it.
            bindable.TextChanged += OnTextChanged;
        }

        protected override void OnDetachingFrom(SearchBar bindable)
        {
            bindable.TextChanged -= OnTextChanged;
            base.OnDetachingFrom(bindable);
        }

        static void OnTextChanged(object sender, TextChangedEventArgs e)
        {
            var searchBar = (SearchBar)sender;
            // Each text change runs the search with SearchCommandParameter, not with the new text
            // itself, so the query receives whatever that parameter is bound to.
            searchBar.SearchCommand?.Execute(searchBar.SearchCommandParameter);
        }
    }
}
