// Stand-in for the Microcharts samples' data, which no registry here serves: seven charts, each of
// another kind, over one small list of entries, for the app's Microcharts page to step through
// (indexes 0 to 6).
namespace Microcharts.Samples
{
    public static class Data
    {
        public static Chart[] CreateXamarinSample()
        {
            var entries = new[]
            {
                new ChartEntry(120) { Label = "Mon", ValueLabel = "120", Color = "#3498DB" },
                new ChartEntry(340) { Label = "Tue", ValueLabel = "340", Color = "#E67E22" },
                new ChartEntry(260) { Label = "Wed", ValueLabel = "260", Color = "#2ECC71" },
                new ChartEntry(450) { Label = "Thu", ValueLabel = "450", Color = "#9B59B6" },
            };
            return new Chart[]
            {
                new BarChart { Entries = entries },
                new PointChart { Entries = entries },
                new LineChart { Entries = entries },
                new DonutChart { Entries = entries },
                new RadialGaugeChart { Entries = entries },
                new RadarChart { Entries = entries },
                new PieChart { Entries = entries },
            };
        }
    }
}
