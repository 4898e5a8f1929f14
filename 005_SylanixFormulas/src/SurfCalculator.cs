/*
 * Ranks sets of products by weighted reach, where each product is one bit of a long and each
 * respondent's chosen products form a bitmask. Sets of a given size are enumerated exhaustively up
 * to maxForTurf; beyond that, the best set is grown one product per round, keeping the top-ranked
 * extension each time. A set's reach is the summed weight of respondents who chose at least one of
 * its products, and results are sorted by reach descending. The top ten become DataTable rows, and
 * a single best row can be picked from them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;

namespace Sylanix.Formulas
{
    public static class SurfCalculator
    {
        /// <summary>
        /// Holds one candidate product set as a bitmask with its weighted reach, which starts at 0
        /// and is accumulated by the Calculate methods.
        /// </summary>
        public class TurfResult
        {
            public long combination;
            public double count;

            public TurfResult(long _combination, double _count)
            {
                this.combination = _combination;
                this.count = _count;
            }
        }

        /// <summary>
        /// Bit j of reponses is set when product j was chosen. The weight is added to the reach of
        /// every combination the respondent touches.
        /// </summary>
        public class TurfData
        {
            public long reponses;
            public double weight;

            public TurfData(long _reponses, double _weight)
            {
                this.reponses = _reponses;
                this.weight = _weight;
            }
        }

        /// <summary>
        /// Recursion builds every set of numberOfSelections products from indices startValue to
        /// numberOfProducts - 1 in increasing order, so each set appears once. For example, 4
        /// products and 2 selections give C(4,2) = 6 masks before filtering.
        /// </summary>
        static public void PopulateCombinationsList(int numberOfSelections, int numberOfProducts, long result, int startValue, List<TurfResult> finalResults, long fixedQuestions)
        {
            for (int i = startValue; i < numberOfProducts; i++)
            {
                if (numberOfSelections > 1)
                {
                    PopulateCombinationsList(numberOfSelections - 1, numberOfProducts, result | ((long)1 << i), i + 1, finalResults, fixedQuestions);
                }
                else
                {
                    long newResult = result | ((long)1 << i);
                    // The AND and XOR parts share no bits, so their sum is newResult |
                    // fixedQuestions, which equals newResult only when every fixed bit is present.
                    // Fixed 010 keeps 011 but drops 101.
                    if ((newResult & fixedQuestions) + (newResult ^ fixedQuestions) == newResult)
                        finalResults.Add(new TurfResult(result | ((long)1 << i), 0)); // TURF
                }
            }
        }

        /// <summary>
        /// Each product not yet in startCombination is added on its own, giving the candidates for
        /// one growth step.
        /// </summary>
        static public void PopulateSurfCombinationsList(long startCombination, int numberOfProducts, List<TurfResult> finalResults)
        {
            for (int i = 0; i < numberOfProducts; i++)
            {
                if ((startCombination & ((long)1 << i)) == 0)
                    finalResults.Add(new TurfResult(startCombination | ((long)1 << i), 0)); // SURF
            }
        }

        private class TurfResultComparer : IComparer<TurfResult>
        {
            /// <summary>
            /// Orders by count descending. List.Sort is not stable, so ties may come out in any
            /// order.
            /// </summary>
            public Int32 Compare(TurfResult x, TurfResult y)
            {
                double value = x.count - y.count;
                if (value < 0) return 1;
                if (value > 0) return -1;
                return 0;
            }
        }

        static public List<TurfResult> CalculateWeightedTurf(List<TurfData> data, int numberOfSelections, int numberOfProducts, long fixedQuestions)
        {
            List<TurfResult> finalResults = new List<TurfResult>();
            PopulateCombinationsList(numberOfSelections, numberOfProducts, 0, 0, finalResults, fixedQuestions);
            foreach (TurfResult result in finalResults)
            {
                foreach (TurfData respondent in data)
                {
                    // A respondent counts once per combination if any chosen product is in it, so
                    // reach is unduplicated. The work is combinations times respondents.
                    if ((respondent.reponses & result.combination) != 0)
                    {
                        result.count += respondent.weight;
                    }
                }
            }

            finalResults.Sort(new TurfResultComparer());

            return finalResults;
        }

        static public List<TurfResult> CalculateWeightedSurf(List<TurfData> data, long startCombination, int numberOfProducts)
        {
            List<TurfResult> finalResults = new List<TurfResult>();
            PopulateSurfCombinationsList(startCombination, numberOfProducts, finalResults);
            foreach (TurfResult result in finalResults)
            {
                foreach (TurfData respondent in data)
                {
                    if ((respondent.reponses & result.combination) != 0)
                    {
                        result.count += respondent.weight;
                    }
                }
            }

            finalResults.Sort(new TurfResultComparer());

            return finalResults;
        }

        public static DataTable GetSurfResultTable(List<TurfData> data, int numberOfSelections, int numberOfProducts, int maxForTurf, long fixedQuestions = 0)
        {            
            // Calculer la base
            double baseTotal = 0;
            // The total weight is the denominator for reach_percent and avg. An empty or
            // zero-weight list makes those divisions NaN or infinity.
            foreach (TurfData d in data)
            {
                baseTotal += d.weight;
            }
            // Calculer les résultats
            List<TurfResult> results;
            // With numberOfSelections 5 and maxForTurf 3, every 3-product set is scored, and then
            // two growth rounds extend the best to 4 and then 5 products.
            if (numberOfSelections <= maxForTurf)
            {
                results = CalculateWeightedTurf(data, numberOfSelections, numberOfProducts, fixedQuestions);
            }
            else
            {
                long combination;

                results = CalculateWeightedTurf(data, maxForTurf, numberOfProducts, fixedQuestions);
                while (numberOfSelections > maxForTurf)
                {
                    // First throws InvalidOperationException when the previous round produced no
                    // results.
                    combination = results.First().combination;

                    results = CalculateWeightedSurf(data, combination | fixedQuestions, numberOfProducts);
                    // The parameter tracks the size of the current best set, so the loop ends when
                    // it reaches numberOfSelections.
                    maxForTurf++;
                }
            }
            
            // Formater les résultats
            DataTable dt = new DataTable();
            dt.Columns.Add(new DataColumn("questions", typeof(string)));
            dt.Columns.Add(new DataColumn("reach", typeof(double))); 
            dt.Columns.Add(new DataColumn("reach_percent", typeof(double))); 
            dt.Columns.Add(new DataColumn("avg", typeof(double)));            

            int i = 0;
            // Rows follow the ranked order of results and stop after ten.
            foreach (TurfResult r in results)
            {
                // Limiter à 10 résultats.
                if (i == 10)
                    break;

                DataRow row = dt.NewRow();

                string q = string.Empty;
                // Retrouver les colonnes.
                for (int j = 0; j < numberOfProducts; j++)
                {
                    if ((r.combination & ((long)1 << j)) != 0)
                        q += " + col" + j;
                }
                // Each combination has at least one bit, so q starts with " + ", and Substring(3)
                // strips it to give e.g. "col0 + col3".
                row["questions"] = q.Substring(3);

                row["reach"] = r.count;
                double percentReach = (r.count / baseTotal) * 100;
                row["reach_percent"] = percentReach;

                double avgPoints = 0;
                foreach (TurfData d in data)
                {
                    // Retrouver les colonnes.
                    for (int j = 0; j < numberOfProducts; j++)
                    {
                        // The respondent's weight is added once per chosen product in the set, so
                        // avg is the weighted mean number of hits. A respondent of weight 2
                        // choosing 2 of its products adds 4.
                        if ((r.combination & ((long)1 << j)) != 0 && (d.reponses & ((long)1 << j)) != 0)
                            avgPoints += d.weight;
                    }
                }
                row["avg"] = avgPoints / baseTotal;

                dt.Rows.Add(row);

                i++;
            }

            return dt;
        }

        public static DataRow GetSurfResultTop1(List<TurfData> data, int numberOfSelections, int numberOfProducts, int maxForTurf, long fixedQuestions = 0)
        {
            DataTable result = GetSurfResultTable(data, numberOfSelections, numberOfProducts, maxForTurf, fixedQuestions);

            // Get best SURF result
            DataView dv = new DataView(result);
            // Ties in reach percent are broken by avg, so more hits win. dv[0] throws if the table
            // is empty.
            dv.Sort = "reach_percent desc, avg desc";
            // NewRow gives a row with the table's columns that is never added to it, so the
            // returned row stays detached.
            DataRow row = result.NewRow();
            row["questions"] = dv[0]["questions"];
            row["reach"] = dv[0]["reach"];
            row["reach_percent"] = dv[0]["reach_percent"];
            row["avg"] = dv[0]["avg"];
            
            return row;
        }
    }
}
