using System.Collections.Generic;
using System.Data;
using Xunit;
using static Sylanix.Formulas.TurfCalculator;

namespace Sylanix.Formulas.Tests
{
    // Expected figures worked out by hand: reach = summed weight of respondents reached by at least one
    // product of the combination, reach % = reach / total weight, avg = summed weight x products reached / total weight.
    public class TurfTests
    {
        // Seven respondents over four products (bit i = product i); weights total 7.5.
        internal static readonly long[] Bits = { 1, 6, 4, 8, 9, 0, 2 };
        internal static readonly double[] Weights = { 2, 1.25, 1.5, 0.25, 1, 1, 0.5 };

        static List<TurfData> Data()
        {
            var list = new List<TurfData>();
            for (int i = 0; i < Bits.Length; i++)
                list.Add(new TurfData(Bits[i], Weights[i]));
            return list;
        }

        internal static void AssertRows(DataTable table, params object[][] expected)
        {
            Assert.Equal(expected.Length, table.Rows.Count);
            for (int i = 0; i < expected.Length; i++)
                AssertRow(table.Rows[i], expected[i]);
        }

        internal static void AssertRow(DataRow row, params object[] expected)
        {
            Assert.Equal(expected[0], row["questions"]);
            string[] cols = { "reach", "reach_percent", "avg" };
            for (int c = 1; c < expected.Length; c++)
                Assert.Equal((double)expected[c], (double)row[cols[c - 1]], 6);
        }

        [Fact]
        public void TurfTableRanksPairsByReachThenAverage()
        {
            AssertRows(GetTurfResultTable(Data(), 2, 4, 4),
                new object[] { "col0 + col2", 5.75, 76.666667, 0.766667 },
                new object[] { "col0 + col1", 4.75, 63.333333, 0.633333 },
                new object[] { "col2 + col3", 4.0, 53.333333, 0.533333 },
                new object[] { "col1 + col2", 3.25, 43.333333, 0.6 },      // tie on reach: higher avg first
                new object[] { "col0 + col3", 3.25, 43.333333, 0.566667 },
                new object[] { "col1 + col3", 3.0, 40.0, 0.4 });
            AssertRow(GetTurfResultTop1(Data(), 2, 4, 4), "col0 + col2", 5.75, 76.666667, 0.766667);
        }

        [Fact]
        public void TurfFixedQuestionsMinimumSelectionsAndStepwiseExtension()
        {
            // product 3 as a fixed question added to every choice of one among products 0-2
            AssertRows(GetTurfResultTable(Data(), 1, 3, 3, 1),
                new object[] { "col2 + col3", 4.0, 53.333333, 0.533333 },
                new object[] { "col0 + col3", 3.25, 43.333333, 0.566667 },
                new object[] { "col1 + col3", 3.0, 40.0, 0.4 });
            // one product of category 0 (products 0, 2) and one of category 1 (1, 3); maxForTurf 1 is raised to 2
            var minSel = new Dictionary<int, int> { { 0, 1 }, { 1, 1 } };
            AssertRows(GetTurfResultTable(Data(), 2, 4, 1, 0, minSel, new List<int> { 0, 1, 0, 1 }),
                new object[] { "col0 + col1", 4.75 }, new object[] { "col2 + col3", 4.0 },
                new object[] { "col1 + col2", 3.25 }, new object[] { "col0 + col3", 3.25 });
            // a minimum for category 0 alone: every pair but 1 + 3 (category 1 has no entry)
            AssertRows(GetTurfResultTable(Data(), 2, 4, 2, 0, new Dictionary<int, int> { { 0, 1 } }, new List<int> { 0, 1, 0, 1 }),
                new object[] { "col0 + col2", 5.75 }, new object[] { "col0 + col1", 4.75 }, new object[] { "col2 + col3", 4.0 },
                new object[] { "col1 + col2", 3.25 }, new object[] { "col0 + col3", 3.25 });
            // three products past maxForTurf 1: best single 0, then 0+2, then the two ways to add a third
            AssertRows(GetTurfResultTable(Data(), 3, 4, 1),
                new object[] { "col0 + col1 + col2", 6.25, 83.333333, 1.0 },
                new object[] { "col0 + col2 + col3", 6.0, 80.0, 0.933333 });
        }

        static List<FrequencyTurfData> FrequencyData()
        {
            return new List<FrequencyTurfData> {
                new FrequencyTurfData(new double[] { 3, 0, 1 }, 2),
                new FrequencyTurfData(new double[] { 0, 2, 2 }, 1),
                new FrequencyTurfData(new double[] { 1, 2, 0 }, 0.5) };
        }

        [Fact]
        public void FrequencyTurfAveragesOrTakesTheMaximum()
        {
            // weighted mean over respondents of the mean frequency of the chosen products (weights total 3.5)
            AssertRows(GetFrequencyTurfResultTable(FrequencyData(), 2, 3, 3),
                new object[] { "col0 + col2", 1.5 }, new object[] { "col0 + col1", 4.75 / 3.5 }, new object[] { "col1 + col2", 1.0 });
            AssertRow(GetFrequencyTurfResultTop1(FrequencyData(), 2, 3), "col0 + col2", 1.5);
            // ... of the highest frequency among the chosen products
            AssertRows(GetFrequencyTurfResultTable(FrequencyData(), 2, 3, 3, freqReachAsMax: true),
                new object[] { "col0 + col1", 9 / 3.5 }, new object[] { "col0 + col2", 8.5 / 3.5 }, new object[] { "col1 + col2", 5 / 3.5 });
            // past maxForTurf 1: best single is product 0, extended by one
            AssertRows(GetFrequencyTurfResultTable(FrequencyData(), 2, 3, 1),
                new object[] { "col0 + col2", 1.5 }, new object[] { "col0 + col1", 4.75 / 3.5 });
        }

        [Fact]
        public void SurfExtendsStepwiseAndKeepsFixedQuestions()
        {
            var data = new List<SurfCalculator.TurfData>();
            for (int i = 0; i < Bits.Length; i++)
                data.Add(new SurfCalculator.TurfData(Bits[i], Weights[i]));
            AssertRows(SurfCalculator.GetSurfResultTable(data, 3, 4, 1),
                new object[] { "col0 + col1 + col2", 6.25, 83.333333, 1.0 },
                new object[] { "col0 + col2 + col3", 6.0, 80.0, 0.933333 });
            // product 3 (mask 8) must be in every pair
            AssertRows(SurfCalculator.GetSurfResultTable(data, 2, 4, 4, 8),
                new object[] { "col2 + col3", 4.0 }, new object[] { "col0 + col3", 3.25 }, new object[] { "col1 + col3", 3.0 });
            AssertRow(SurfCalculator.GetSurfResultTop1(data, 2, 4, 4, 8), "col2 + col3", 4.0, 53.333333, 0.533333);
        }
    }
}
