/*
 * Ranks the subsets of items that reach the most weighted respondents, either as yes/no reach over
 * answer bitmasks or as a frequency score over per-item values. A subset is a long bitmask: bits 0
 * to numberOfProducts-1 are the selectable products, and the fixed questions sit directly above
 * them. Up to maxForTurf items, every subset is enumerated, scored and sorted best first. Beyond
 * that, the best maxForTurf-subset is grown one product at a time. The winners go into a DataTable
 * of at most ten rows, and the Top1 methods read its best row.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Sylanix.Formulas
{
    public static class TurfCalculator
    {

        /// <summary>
        /// Bit i of Decimal lands at index i, lowest bit first. For example, 6 with length 4 gives
        /// [0,1,1,0]. Zero or a negative value leaves the array all zeros, and length must cover
        /// the highest set bit.
        /// </summary>
        public static int[] ToBinaryArray(long Decimal, int length)
        {
            long bufferdecimal = Decimal;
            long binaryvalue;
            int[] binaryarray = new int[length];
            int count = 0;

            while (bufferdecimal > 0)

            {
                binaryvalue = bufferdecimal % 2;
                binaryarray[count] = Convert.ToInt32(binaryvalue);
                bufferdecimal = bufferdecimal / 2;
                count++;
            }
            return binaryarray;
        }

        /// <summary>
        /// Scores each candidate subset per respondent, either as the mean frequency of the chosen
        /// items or, when freqReachAsMax is set, as the highest frequency among them. The score is
        /// weighted by respondent weight and divided by the total weight, and the list is returned
        /// sorted best first.
        /// </summary>
        public static List<TurfResult> CalculateWeightedFrequencyTurf(List<FrequencyTurfData> data, int numberOfSelections, int numberOfProducts, int fixedQuestions, long fixedQuestionsInt64, Dictionary<int, int> minSelections, List<int> categoryIds,
            bool freqReachAsMax)
        {
            double totalSurfWeight = 0;
            foreach (FrequencyTurfData surf in data)
                totalSurfWeight += surf.weight;

            List<TurfResult> results = new List<TurfResult>();
            // With zero selections the only candidate is the fixed questions on their own.
            // Otherwise, a minimum-per-category filter is used when both minSelections and
            // categoryIds are given.
            if (numberOfSelections > 0)
            {
                if (minSelections != null && minSelections.Count > 0 && categoryIds != null)
                    PopulateCombinationsList(numberOfSelections, numberOfProducts, 0, 0, results, minSelections, categoryIds);
                else
                    PopulateCombinationsList(numberOfSelections, numberOfProducts, 0, 0, results);
            }
            else
                results.Add(new TurfResult(fixedQuestionsInt64, 0, 0));
            foreach (TurfResult result in results)
            {
                // Enumerated combinations hold only product bits, so the fixed questions are
                // merged in before scoring.
                result.combination = result.combination | fixedQuestionsInt64;
                // combinationInt[i] is 1 for chosen items, so multiplying by it zeroes out the
                // frequencies of unchosen items.
                int[] combinationInt = ToBinaryArray(result.combination, numberOfProducts + fixedQuestions);
                double calc = 0;
                double maxFreqReach = 0;
                foreach (FrequencyTurfData surf in data)
                {
                    double surfCalc = 0;
                    double maxSurfCalc = 0;
                    for (int i = 0; i < (numberOfProducts + fixedQuestions); i++)
                    {
                        // Because maxSurfCalc starts at 0, zero or negative frequencies never
                        // become the maximum. Example: frequencies [2,5,1] with mask 5 (items 0
                        // and 2) give a max of 2 and a sum of 3.
                        if (freqReachAsMax && maxSurfCalc < combinationInt[i] * surf.frequencies[i])
                            maxSurfCalc = combinationInt[i] * surf.frequencies[i];
                        else if (!freqReachAsMax)
                            surfCalc += (combinationInt[i] * surf.frequencies[i]);
                    }

                    if (freqReachAsMax)
                    {
                        maxFreqReach += (maxSurfCalc * surf.weight);
                    }
                    else if (!freqReachAsMax)
                    {
                        // Dividing by the number of chosen items turns the sum into a mean per
                        // item. In the example above, 3 / 2 = 1.5.
                        surfCalc /= (numberOfSelections + fixedQuestions);
                        calc += surfCalc * surf.weight;
                    }


                }

                if (freqReachAsMax)
                {
                    maxFreqReach = (maxFreqReach / totalSurfWeight);
                }
                else if (!freqReachAsMax)
                {
                    calc = (calc / totalSurfWeight);
                }
                // count first takes the mean-mode value, which stays 0 in max mode, and the next
                // line replaces it when freqReachAsMax is set.
                result.count = calc;
                if (freqReachAsMax)
                    result.count = maxFreqReach;

            }
            results.Sort(new TurfResultComparer());
            return results;
        }

        /// <summary>
        /// Scores every one-product extension of startCombination in the same way as
        /// CalculateWeightedFrequencyTurf. startCombination must already contain the fixed bits.
        /// </summary>
        public static List<TurfResult> CalculateWeightedFrequencySurf(List<FrequencyTurfData> data, long startCombination, int numberOfSelections, int numberOfProducts, int fixedQuestions,
            bool freqReachAsMax)
        {
            double totalSurfWeight = 0;
            foreach (FrequencyTurfData surf in data)
                totalSurfWeight += surf.weight;

            List<TurfResult> results = new List<TurfResult>();
            PopulateSurfCombinationsList(startCombination, numberOfProducts, results);
            foreach (TurfResult result in results)
            {
                int[] combinationInt = ToBinaryArray(result.combination, numberOfProducts + fixedQuestions);
                double calc = 0;
                double maxFreqReach = 0;
                foreach (FrequencyTurfData surf in data)
                {
                    double surfCalc = 0;
                    double maxSurfCalc = 0;
                    for (int i = 0; i < (numberOfProducts + fixedQuestions); i++)
                    {
                        if (freqReachAsMax && maxSurfCalc < combinationInt[i] * surf.frequencies[i])
                            maxSurfCalc = combinationInt[i] * surf.frequencies[i];
                        else if (!freqReachAsMax)
                            surfCalc += (combinationInt[i] * surf.frequencies[i]);
                    }

                    if (freqReachAsMax)
                    {
                        maxFreqReach += (maxSurfCalc * surf.weight);
                    }
                    else if (!freqReachAsMax)
                    {
                        // numberOfSelections is the final target size, not the size of these
                        // candidates, but the divisor is the same for every candidate in one call,
                        // so the ranking used by the caller is unchanged.
                        surfCalc /= (numberOfSelections + fixedQuestions);
                        calc += surfCalc * surf.weight;
                    }
                }
                if (freqReachAsMax)
                {
                    maxFreqReach = (maxFreqReach / totalSurfWeight);
                }
                else if (!freqReachAsMax)
                {
                    calc = (calc / totalSurfWeight); ;
                }
                result.count = calc;
                if (freqReachAsMax)
                    result.count = maxFreqReach;
            }
            results.Sort(new TurfResultComparer());
            return results;
        }

        /// <summary>
        /// Convenience overload that starts with an empty cache, so the exhaustive step is always
        /// computed.
        /// </summary>
        public static DataTable GetFrequencyTurfResultTable(List<FrequencyTurfData> data, int numberOfSelections, int numberOfProducts, int maxForTurf, int fixedQuestions = 0, Dictionary<int, int> minSelections = null, List<int> categoryIds = null,
            bool freqReachAsMax = false)
        {
            List<TurfResult> maxFrequencyTurfResultList = new List<TurfResult>();
            return GetFrequencyTurfResultTable(data, numberOfSelections, numberOfProducts,
            maxForTurf, ref maxFrequencyTurfResultList, fixedQuestions, minSelections, categoryIds, freqReachAsMax);
        }

        /// <summary>
        /// maxFrequencyTurfResultList caches the exhaustive result at maxForTurf across calls. A
        /// non-empty list passed in is reused as is, so it must come from the same data and
        /// settings.
        /// </summary>
        public static DataTable GetFrequencyTurfResultTable(List<FrequencyTurfData> data, int numberOfSelections, int numberOfProducts, int maxForTurf,
            ref List<TurfResult> maxFrequencyTurfResultList, int fixedQuestions = 0, Dictionary<int, int> minSelections = null, List<int> categoryIds = null,
            bool freqReachAsMax = false)
        {
            // Builds fixedQuestions one-bits and shifts them above the products. For example, 3
            // fixed questions and 5 products give 0b111 << 5 = 224.
            long fixedQuestionsInt64 = 0;
            for (int i = 0; i < fixedQuestions; i++)
                fixedQuestionsInt64 |= 1L << i;
            fixedQuestionsInt64 <<= numberOfProducts;

            // The exhaustive step must be large enough to satisfy every category minimum at once,
            // so maxForTurf is raised to their sum.
            if (minSelections != null && minSelections.Count > 0 && minSelections.Values.Sum() > maxForTurf)
                maxForTurf = minSelections.Values.Sum();

            List<TurfResult> results;
            if (numberOfSelections <= maxForTurf)
                results = CalculateWeightedFrequencyTurf(data, numberOfSelections, numberOfProducts, fixedQuestions, fixedQuestionsInt64, minSelections, categoryIds, freqReachAsMax);
            else
            {
                if (maxFrequencyTurfResultList == null || maxFrequencyTurfResultList.Count == 0)
                    maxFrequencyTurfResultList = CalculateWeightedFrequencyTurf(data, maxForTurf, numberOfProducts, fixedQuestions, fixedQuestionsInt64, minSelections, categoryIds, freqReachAsMax);
                results = maxFrequencyTurfResultList;
                // Greedy growth: results is sorted best first, so First() is the current best
                // subset, and each pass adds the single product that scores highest on top of it.
                while (numberOfSelections > maxForTurf)
                {
                    long originalCombination = results.First().combination;
                    results = CalculateWeightedFrequencySurf(data, originalCombination | fixedQuestionsInt64, numberOfSelections, numberOfProducts, fixedQuestions, freqReachAsMax);
                    maxForTurf++;
                }
            }
            DataTable dt = new DataTable();
            dt.Columns.Add(new DataColumn("questions", typeof(string)));
            dt.Columns.Add(new DataColumn("reach", typeof(double)));
            int j = 0;
            foreach (TurfResult result in results)
            {
                // Only the ten best results become rows.
                if (j == 10)
                    break;
                DataRow row = dt.NewRow();
                string productList = string.Empty;
                for (int i = 0; i < (numberOfProducts + fixedQuestions); i++)
                {
                    if ((result.combination & (1L << i)) != 0)
                        productList += " + col" + i;
                }
                // Substring(3) drops the leading " + ". For example, mask 5 builds " + col0 +
                // col2", which becomes "col0 + col2".
                row["questions"] = productList.Substring(3);
                row["reach"] = result.count;
                dt.Rows.Add(row);
                j++;
            }

            return dt;

        }

        public static DataRow GetFrequencyTurfResultTop1(List<FrequencyTurfData> data, int numberOfSelections, int numberOfProducts)
        {
            // Passing numberOfProducts as maxForTurf keeps any feasible selection size on the
            // exhaustive path.
            return GetFrequencyTurfResultTop1(data, numberOfSelections, numberOfProducts, numberOfProducts, 0);
        }

        public static DataRow GetFrequencyTurfResultTop1(List<FrequencyTurfData> data, int numberOfSelections, int numberOfProducts, int maxForTurf, int fixedQuestions = 0)
        {
            // The returned row belongs to dt's schema but is never added to dt, so it is detached.
            DataTable dt = GetFrequencyTurfResultTable(data, numberOfSelections, numberOfProducts, maxForTurf, fixedQuestions);
            DataView dv = new DataView(dt);
            dv.Sort = "reach desc";
            DataRow dr = dt.NewRow();
            dr["questions"] = dv[0]["questions"];
            dr["reach"] = dv[0]["reach"];
            return dr;
        }

        /// <summary>
        /// Recursively builds every numberOfSelections-sized subset of products. Starting each
        /// level at i + 1 keeps indices rising, so each subset appears once. Example with 3
        /// products and 2 selections: masks 3, 5, 6 in that order.
        /// </summary>
        public static void PopulateCombinationsList(int numberOfSelections, int numberOfProducts, long result, int startValue, List<TurfResult> finalResults)
        {
            for (int i = startValue; i < numberOfProducts; i++)
            {
                if (numberOfSelections > 1)
                    PopulateCombinationsList(numberOfSelections - 1, numberOfProducts, result | 1L << i, i + 1, finalResults);
                else
                {
                    finalResults.Add(new TurfResult(result | 1L << i, 0, 0));

                }
            }

        }

        /// <summary>
        /// Same enumeration as above, but a finished subset is kept only if it contains at least
        /// minSelections[c] products of each category c. categoryIds[j] gives the category of
        /// product j.
        /// </summary>
        public static void PopulateCombinationsList(int numberOfSelections, int numberOfProducts, long result, int startValue, List<TurfResult> finalResults, Dictionary<int, int> minSelections, List<int> categoryIds)
        {
            Dictionary<int, int> workingMinSelectionDict = new Dictionary<int, int>(minSelections);
            for (int i = startValue; i < numberOfProducts; i++)
            {

                if (numberOfSelections > 1)
                    PopulateCombinationsList(numberOfSelections - 1, numberOfProducts, result | 1L << i, i + 1, finalResults, minSelections, categoryIds);
                else
                {
                    // The counts are copied afresh for each finished subset, so decrements from
                    // one candidate never leak into another.
                    workingMinSelectionDict = new Dictionary<int, int>(minSelections);
                    for (int j = 0; j < numberOfProducts; j++)
                    {
                        // Only product bits below numberOfProducts are checked, so fixed questions
                        // never count toward a category. Products whose category has no minimum
                        // are skipped.
                        if ((1L << j & (result | 1L << i)) != 0 && workingMinSelectionDict.ContainsKey(categoryIds[j]))
                        {
                            workingMinSelectionDict[categoryIds[j]] = workingMinSelectionDict[categoryIds[j]] - 1;
                        }
                    }
                    // Every remaining count must be zero or below. Example: minSelections {7:1}
                    // with categoryIds [7,8,8] keeps {0,1} but drops {1,2}. Values.Max needs a
                    // non-empty dictionary, which both callers check before choosing this path.
                    if (workingMinSelectionDict.Values.Max() <= 0)
                        finalResults.Add(new TurfResult(result | 1L << i, 0, 0));
                }
            }

        }

        /// <summary>
        /// Yes/no reach: a respondent counts once if they answered yes to any item in the subset.
        /// They add weightTurf, or weight when weightTurf is -1. count is a weighted total, not a
        /// share.
        /// </summary>
        public static List<TurfResult> CalculateWeightedTurf(List<TurfData> data, int numberOfSelections, int numberOfProducts, long fixedQuestionsInt64, 
            Dictionary<int, int> minSelections, List<int> categoryIds)
        {
            List<TurfResult> results = new List<TurfResult>();
            if (numberOfSelections > 0)
            {
                if (minSelections != null && minSelections.Count > 0 && categoryIds != null)
                    PopulateCombinationsList(numberOfSelections, numberOfProducts, 0, 0, results, minSelections, categoryIds);
                else
                    PopulateCombinationsList(numberOfSelections, numberOfProducts, 0, 0, results);
            }
            else
                results.Add(new TurfResult(fixedQuestionsInt64, 0, 0));
            foreach (TurfResult result in results)
            {
                result.combination = result.combination | fixedQuestionsInt64;
                foreach (TurfData value in data)
                {
                    if ((value.reponses & result.combination) != 0)
                    {
                        if (value.weightTurf != -1)
                            result.count += value.weightTurf;
                        else result.count += value.weight;
                    }
                }
            }
            results.Sort(new TurfResultComparer());
            return results;
        }
        /// <summary>
        /// Produces one candidate per product bit not yet set in startCombination. Fixed bits above
        /// numberOfProducts are never touched. Example: start 0b0101 with 4 products gives 0b0111
        /// and 0b1101.
        /// </summary>
        public static void PopulateSurfCombinationsList(long startCombination, int numberOfProducts, List<TurfResult> finalResults)
        {
            for (int i = 0; i < numberOfProducts; i++)
            {
                if ((startCombination & (1L << i)) == 0)
                    finalResults.Add(new TurfResult(startCombination | 1L << i, 0, 0));
            }
        }
        /// <summary>
        /// Scores each one-product extension with the same any-yes reach rule as
        /// CalculateWeightedTurf and sorts them best first.
        /// </summary>
        public static List<TurfResult> CalculateWeightedSurf(List<TurfData> data, long startCombination, int numberOfProducts)
        {
            List<TurfResult> results = new List<TurfResult>();
            PopulateSurfCombinationsList(startCombination, numberOfProducts, results);
            foreach (TurfResult result in results)
            {
                foreach (TurfData value in data)
                {
                    if ((value.reponses & result.combination) != 0)
                    {
                        if (value.weightTurf != -1)
                            result.count += value.weightTurf;
                        else result.count += value.weight;
                    }
                }
            }
            results.Sort(new TurfResultComparer());
            return results;
        }

        public static DataTable GetTurfResultTable(List<TurfData> data, int numberOfSelections, int numberOfProducts, int maxForTurf,  int fixedQuestions = 0, Dictionary<int, int> minSelections = null, List<int> categoryIds = null)
        {
            List<TurfResult> maxturfResultList = new List<TurfResult>();
            return GetTurfResultTable(data, numberOfSelections, numberOfProducts,
            maxForTurf, ref maxturfResultList, fixedQuestions, minSelections, categoryIds);
        }
        /// <summary>
        /// surfs sums plain weight, so it is the denominator for reach_percent and avg even when
        /// weightTurf values were used for reach.
        /// </summary>
        public static DataTable GetTurfResultTable(List<TurfData> data, int numberOfSelections, int numberOfProducts, int maxForTurf, ref List<TurfResult> maxturfResultList, int fixedQuestions = 0, Dictionary<int, int> minSelections=null, List<int> categoryIds = null)
        {
            double surfs = 0;
            foreach (TurfData dr in data)
                surfs += dr.weight;

            long fixedQuestionsInt64 = 0;
            for (int i = 0; i < fixedQuestions; i++)
                fixedQuestionsInt64 |= 1L << i;
            fixedQuestionsInt64 <<= numberOfProducts;

            // Unlike the frequency variant, this check has no Count test, but an empty dictionary
            // sums to 0 and leaves maxForTurf unchanged.
            if (minSelections != null && minSelections.Values.Sum() > maxForTurf)
                maxForTurf = minSelections.Values.Sum();

            List<TurfResult> results;
            if (numberOfSelections <= maxForTurf)
                results = CalculateWeightedTurf(data, numberOfSelections, numberOfProducts, fixedQuestionsInt64, minSelections, categoryIds);
            else
            {
                if (maxturfResultList == null || maxturfResultList.Count == 0)
                    maxturfResultList = CalculateWeightedTurf(data, maxForTurf, numberOfProducts, fixedQuestionsInt64, minSelections, categoryIds);
                results = maxturfResultList;
                while (numberOfSelections > maxForTurf)
                {
                    long originalCombination = results.First().combination;
                    results = CalculateWeightedSurf(data, originalCombination | fixedQuestionsInt64, numberOfProducts);
                    maxForTurf++;
                }
            }
            int resultIndex = 0;
            double previousvalue = 0;
            List<TurfResult> final_results = new List<TurfResult>();
            foreach (TurfResult result in results)
            {
                // Indices 0 to 10 are always kept. After that, results are kept only while they
                // tie the previous count, so tied entries at the cut are scored for avg and can be
                // reordered by it.
                if (resultIndex > 10 && previousvalue != result.count)
                    break;
                previousvalue = result.count;
                final_results.Add(result);
                resultIndex++;
            }

            foreach (var result in final_results)
            {
                foreach (TurfData availabilities in data)
                {
                    for (int i = 0; i < (numberOfProducts + fixedQuestions); i++)
                    {
                        // Both sides reduce to a single-bit test. avg sums, for each respondent,
                        // weight times the number of chosen items they said yes to.
                        if (((result.combination & ((result.combination) & (1L << i)))) != 0 && ((((availabilities.reponses)) & ((availabilities.reponses) & (1L << i))) != 0))
                        {
                            result.average += availabilities.weight;
                        }
                    }


                }

            }
            // Re-sorting lets the comparer break reach ties with the avg totals just computed.
            final_results.Sort(new TurfResultComparer());

            DataTable dt = new DataTable();
            dt.Columns.Add(new DataColumn("questions", typeof(string)));
            dt.Columns.Add(new DataColumn("reach", typeof(double)));
            dt.Columns.Add(new DataColumn("reach_percent", typeof(double)));
            dt.Columns.Add(new DataColumn("avg", typeof(double)));
           
            int j = 0;
            foreach (TurfResult result in final_results)
            {
                if (j == 10)
                    break;
                DataRow row = dt.NewRow();
                string productList = string.Empty;
                for (int i = 0; i < (numberOfProducts + fixedQuestions); i++)
                {
                    if ((result.combination & (1L << i)) != 0)
                        productList += " + col" + i;
                }
                row["questions"] = productList.Substring(3);
                row["reach"] = result.count;
                // Division binds before the multiplication. For example, count 30 and surfs 120
                // give 25.
                double value = result.count / surfs*100;
                row["reach_percent"] = value;
                // Dividing by total weight turns the sum into the weighted mean number of chosen
                // items each respondent said yes to.
                result.average = result.average / surfs;
                row["avg"] = result.average;
                dt.Rows.Add(row);
                j++;
            }

            return dt;

        }

        public static DataRow GetTurfResultTop1(List<TurfData> data, int numberOfSelections, int numberOfProducts, int maxForTurf,int fixedQuestions = 0, Dictionary<int, int> minSelections = null, List<int> categoryIds = null)
        {
            List<TurfResult> maxturfResultList = new List<TurfResult>();
            return GetTurfResultTop1(data, numberOfSelections, numberOfProducts,
           maxForTurf, ref maxturfResultList, fixedQuestions,  minSelections, categoryIds);
        }

        public static DataRow GetTurfResultTop1(List<TurfData> data, int numberOfSelections, int numberOfProducts, int maxForTurf, ref List<TurfResult> maxturfResultList, int fixedQuestions = 0, Dictionary<int, int> minSelections = null, List<int> categoryIds = null)
        {
            DataTable dt = GetTurfResultTable(data, numberOfSelections, numberOfProducts, maxForTurf, ref maxturfResultList, fixedQuestions,  minSelections, categoryIds);
            DataView dv = new DataView(dt);
            // The best row is taken by percentage reach, with ties broken by avg. The copied row
            // is detached from dt.
            dv.Sort = "reach_percent desc, avg desc";
            DataRow dr = dt.NewRow();
            dr["questions"] = dv[0]["questions"];
            dr["reach"] = dv[0]["reach"];
            dr["reach_percent"] = dv[0]["reach_percent"];
            dr["avg"] = dv[0]["avg"];
            return dr;
        }

        /// <summary>
        /// One respondent for the frequency variant. frequencies is indexed like the combination
        /// bits (products, then fixed questions) and needs at least numberOfProducts +
        /// fixedQuestions entries.
        /// </summary>
        public class FrequencyTurfData
        {
            public double[] frequencies;
            public double weight;

            public FrequencyTurfData(double[] _frequencies, double _weight)
            {
                this.frequencies = _frequencies;
                this.weight = _weight;
            }
        }

        /// <summary>
        /// combination is the subset bitmask. count is its reach or frequency score. average holds
        /// the weighted yes-count total, which the table step divides by total weight for the rows
        /// it writes.
        /// </summary>
        public class TurfResult
        {
            public long combination;
            public double count;
            public double average;

            public TurfResult(long _combination, double _count, double _average)
            {
                this.combination = _combination;
                this.count = _count;
                this.average = _average;
            }
        }
        
        private class TurfResultComparer : IComparer<TurfResult>
        {
            /// <summary>
            /// Orders best first: higher count first, and equal counts by higher average. Example:
            /// counts 5 and 3 give 2 &gt; 0, so the method returns -1 and x comes first.
            /// </summary>
            public int Compare(TurfResult x, TurfResult y)
            {
                double result = x.count == y.count ? x.average - y.average : x.count - y.count;
                if (result < 0)
                {
                    return 1;
                }
                else if (result > 0)
                {
                    return -1;
                }
                else
                {
                    return 0;
                }
            }
        }

        /// <summary>
        /// reponses has bit i set when the respondent said yes to item i. weightTurf of -1 means
        /// reach uses weight instead.
        /// </summary>
        public class TurfData
        {
            public long reponses;
            public double weight;
            public double weightTurf;
            public TurfData(long _reponses, double _weight, double _weightTurf = -1)
            {
                reponses = _reponses;
                weight = _weight;
                weightTurf = _weightTurf;
            }
        }
      
        
    }

}
