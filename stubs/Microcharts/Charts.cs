// Stand-in for the Microcharts package, which no registry here serves: the chart kinds only hold
// their entries; nothing is drawn (no SkiaSharp renderer is rebuilt), so a colour is kept as a
// "#RRGGBB" string.
using System.Collections.Generic;

namespace Microcharts
{
    public abstract class Chart
    {
        public IEnumerable<ChartEntry> Entries { get; set; }
    }

    public class ChartEntry
    {
        public ChartEntry(float value)
        {
            Value = value;
        }

        public float Value { get; }

        public string Label { get; set; }

        public string ValueLabel { get; set; }

        public string Color { get; set; }
    }

    public class BarChart : Chart
    {
    }

    public class PointChart : Chart
    {
    }

    public class LineChart : Chart
    {
    }

    public class DonutChart : Chart
    {
    }

    public class RadialGaugeChart : Chart
    {
    }

    public class RadarChart : Chart
    {
    }

    public class PieChart : Chart
    {
    }
}
