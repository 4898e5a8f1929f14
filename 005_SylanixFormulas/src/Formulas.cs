/*
 * Computes descriptive statistics over int and double lists, runs z-tests that decide whether two
 * percentages, two means, or a subgroup and its total differ significantly, and adds string
 * extensions that shorten text or insert break markers. Each test parses its object arguments to
 * double and returns 0 when either sample is below minN. Otherwise it computes a z ratio, compares
 * its absolute value with the critical value for the chosen ConfidenceLevel, and returns 1 or -1
 * for the direction of a significant difference.
 */
using System;
using System.Collections.Generic;
using System.Net;

namespace Sylanix.Formulas
{
    public static class Formulas
    {
        #region Statistiques
        public static int Range(List<int> items)
        {
            // Sorting a copy leaves the caller's list in its order. An empty list makes Count - 1
            // equal -1, and the indexer throws ArgumentOutOfRangeException.
            items = new List<int>(items);
            items.Sort();
            return items[items.Count - 1] - items[0];
        }

        public static double Range(List<double> items)
        {
            // After sorting, the last element is the maximum and the first is the minimum, so
            // {4.5, 1.0, 3.0} gives 3.5.
            items = new List<double>(items);
            items.Sort();
            return items[items.Count - 1] - items[0];
        }

        public static double Mean(List<int> items)
        {
            double total = 0;
            foreach (int item in items)
            {
                total += item;
            }
            // The total is a double, so an empty list gives 0/0 = NaN rather than throwing.
            return total / items.Count;
        }

        public static double Mean(List<double> items)
        {
            double total = 0;
            foreach (double item in items)
            {
                total += item;
            }
            return total / items.Count;
        }

        public static double Median(List<int> items)
        {
            // n is the last index. For an odd count, n/2 is the middle element. For an even count,
            // n/2 and n/2 + 1 are the two middle elements: 4 items give n = 3, so indices 1 and 2
            // are averaged.
            int n = items.Count - 1;
            items = new List<int>(items);
            items.Sort();
            if (items.Count % 2 == 1)
                return items[n / 2];
            // The pair is widened to double before halving, so {1,2,3,4} gives (2 + 3) / 2 = 2.5.
            double m = (items[n / 2] * 1) + items[n / 2 + 1];
            return m / 2;
        }

        public static double Median(List<double> items)
        {
            int n = items.Count - 1;
            items = new List<double>(items);
            items.Sort();
            if (items.Count % 2 == 1)
                return items[n / 2];
            double m = items[(n) / 2] + items[(n) / 2 + 1];
            return m / 2;
        }
        #endregion

        #region Différence statistiques de 2 échantillons
        /// <summary>
        /// Évalue la significativité du pourcentage d'une population comparativement
        /// à un 2e pourcentage d'une autre population.
        /// Ex. Y'a t'il une différence significative entre 80.3 % des hommes et 67.2% des femmes...
        /// </summary>
        public static SByte DependentSigDiffBetw2Perc(object percA, object percB, object nA, object nB, ConfidenceLevel confidenceLevel = ConfidenceLevel.Perc95, uint minN = 30)
        {
            // % 0-100
            double p1 = 0;
            // TryParse uses the current culture and leaves 0 when parsing fails. Convert.ToString
            // of null yields an empty string, so a missing argument also becomes 0.
            double.TryParse(Convert.ToString(percA), out p1);
            double p2 = 0;
            double.TryParse(Convert.ToString(percB), out p2);

            // nombre de répondants
            double n1 = 0;
            double.TryParse(Convert.ToString(nA), out n1);
            double n2 = 0;
            double.TryParse(Convert.ToString(nB), out n2);

            // A count below minN, including one that failed to parse and became 0, is reported as
            // no significant difference.
            if (n1 < minN || n2 < minN)
                return 0;

            // The difference is divided by the unpooled standard error sqrt(p1(1-p1)/n1 +
            // p2(1-p2)/n2), and the sign of the ratio gives the direction.
            double critERatio = (p1 - p2) / Math.Sqrt(((p1 * (1 - p1)) / n1) + ((p2 * (1 - p2)) / n2));

            // 1.645, 1.96 and 2.58 are the two-sided standard normal critical values for 90, 95
            // and 99 percent. A NaN ratio fails every comparison and falls through to 0.
            if ((confidenceLevel == ConfidenceLevel.Perc95 && Math.Abs(critERatio) > 1.96) ||
                (confidenceLevel == ConfidenceLevel.Perc90 && Math.Abs(critERatio) > 1.645) ||
                (confidenceLevel == ConfidenceLevel.Perc99 && Math.Abs(critERatio) > 2.58))
            {
                return critERatio > 0 ? (SByte)1 : (SByte)(-1);
            }

            return 0;
        }

        /// <summary>
        /// Évalue la significativité du pourcentage d'une population comparativement
        /// à un 2e pourcentage d'une autre population.
        /// Ex. Y'a t'il une différence significative entre 80.3 % des hommes et 67.2% des femmes...
        /// </summary>
        public static SByte IndependentSigDiffBetw2Perc(object percA, object percB, object nA, object nB, ConfidenceLevel confidenceLevel = ConfidenceLevel.Perc95, uint minN = 30)
        {
            // % 0-100
            double p1 = 0;
            double.TryParse(Convert.ToString(percA), out p1);
            double p2 = 0;
            double.TryParse(Convert.ToString(percB), out p2);

            // nombre de répondants
            double n1 = 0;
            double.TryParse(Convert.ToString(nA), out n1);
            double n2 = 0;
            double.TryParse(Convert.ToString(nB), out n2);

            if (n1 < minN || n2 < minN)
                return 0;

            // The pooled proportion is weighted by sample sizes and gives the standard error under
            // the hypothesis that both proportions are equal.
            double p = (p1 * n1 + p2 * n2) / (n1 + n2);
            double critERatio = p * (1 - p) * (1 / n1 + 1 / n2);
            critERatio = Math.Sqrt(critERatio);
            // With p1 = 0.6, n1 = 100, p2 = 0.5 and n2 = 100: p = 0.55, variance 0.2475 × 0.02 =
            // 0.00495, standard error ≈ 0.0704, ratio ≈ 1.42. That is below 1.96, so the 95
            // percent result is 0.
            critERatio = Math.Abs(p1 - p2) / critERatio;

            if ((confidenceLevel == ConfidenceLevel.Perc95 && Math.Abs(critERatio) > 1.96) ||
                (confidenceLevel == ConfidenceLevel.Perc90 && Math.Abs(critERatio) > 1.645) ||
                (confidenceLevel == ConfidenceLevel.Perc99 && Math.Abs(critERatio) > 2.58))
            {
                // The ratio is already absolute, so the direction comes from comparing the
                // proportions directly.
                return p1 > p2 ? (SByte)1 : (SByte)(-1);
            }

            return 0;
        }

        /// <summary>
        /// Évalue la significativité d'une moyenne comparativement
        /// à une 2e moyenne d'une autre population.
        /// </summary>
        public static SByte IndependentSigDiffBetw2Means(object meanA, object meanB, object nA, object nB, object stdA, object stdB, ConfidenceLevel confidenceLevel = ConfidenceLevel.Perc95, uint minN = 30)
        {
            double m1 = 0;
            double.TryParse(Convert.ToString(meanA), out m1);
            double m2 = 0;
            double.TryParse(Convert.ToString(meanB), out m2);

            // nombre de répondants
            double n1 = 0;
            double.TryParse(Convert.ToString(nA), out n1);
            double n2 = 0;
            double.TryParse(Convert.ToString(nB), out n2);

            double s1 = 0;
            double.TryParse(Convert.ToString(stdA), out s1);
            double s2 = 0;
            double.TryParse(Convert.ToString(stdB), out s2);

            if (n1 < minN || n2 < minN)
                return 0;

            // The pooled standard deviation combines both variances, each weighted by its n - 1.
            double sAll = Math.Sqrt((((n1 - 1) * Math.Pow(s1, 2)) + ((n2 - 1) * Math.Pow(s2, 2))) / (n1 + n2 - 2));
            double sTot = sAll * Math.Sqrt((1 / n1) + (1 / n2));
            // If both standard deviations are 0, equal means give 0/0 = NaN and return 0, while
            // different means give infinity and count as significant.
            double critERatio = Math.Abs(m1 - m2) / sTot;

            if ((confidenceLevel == ConfidenceLevel.Perc95 && Math.Abs(critERatio) > 1.96) ||
                (confidenceLevel == ConfidenceLevel.Perc90 && Math.Abs(critERatio) > 1.645) ||
                (confidenceLevel == ConfidenceLevel.Perc99 && Math.Abs(critERatio) > 2.58))
            {
                return m1 > m2 ? (SByte)1 : (SByte)(-1);
            }

            return 0;
        }

        /// <summary>
        /// Évalue la significativité du pourcentage d'une population comparativement
        /// à la même variable sur l'ensemble de la base de données contenant cette population.
        /// </summary>
        public static SByte SigDiffBetwMeanAndTotal(object mean, object meanTotal, object n, object nTotal, ConfidenceLevel confidenceLevel = ConfidenceLevel.Perc95, uint minN = 30)
        {
            // % 0-100
            double p1 = 0;
            // p1 holds the total and p2 the subgroup, so a positive ratio means the subgroup lies
            // above the total.
            double.TryParse(Convert.ToString(meanTotal), out p1);
            double p2 = 0;
            double.TryParse(Convert.ToString(mean), out p2);

            // nombre de répondants
            double n1 = 0;
            double.TryParse(Convert.ToString(nTotal), out n1);
            double n2 = 0;
            double.TryParse(Convert.ToString(n), out n2);

            // on calcule les écart-types en raison de binaire 0/1
            double s1 = Math.Sqrt(p1 * (1 - p1));
            // sqrt(p(1-p)) is the standard deviation of a 0/1 variable with proportion p.
            double s2 = Math.Sqrt(p2 * (1 - p2));

            if (n1 < minN || n2 < minN)
                return 0;

            double sAll = (((n1 - 1) * Math.Pow(s1, 2)) + ((n2 - 1) * Math.Pow(s2, 2))) / (n1 + n2 - 2); // sAll is the bulk-combined variance
            // With total p1 = 0.5, n1 = 1000 and subgroup p2 = 0.6, n2 = 100: pooled variance ≈
            // 0.2491, standard error ≈ 0.0523, ratio ≈ 1.91. That is significant at 90 percent but
            // not at 95.
            double sTot = Math.Sqrt(sAll / n1 + sAll / n2); // sTot is the overall pooled standard error
            double critERatio = (p2 - p1) / sTot;

            if ((confidenceLevel == ConfidenceLevel.Perc95 && Math.Abs(critERatio) > 1.96) ||
                (confidenceLevel == ConfidenceLevel.Perc90 && Math.Abs(critERatio) > 1.645) ||
                (confidenceLevel == ConfidenceLevel.Perc99 && Math.Abs(critERatio) > 2.58))
            {
                return critERatio > 0 ? (SByte)1 : (SByte)(-1);
            }

            return 0;
        }
        #endregion

        /// <summary>
        /// The value selects which critical value the tests use. A value outside these three
        /// matches no threshold, so every test returns 0 for it.
        /// </summary>
        public enum ConfidenceLevel
        {
            Perc90 = 0,
            Perc95 = 1,
            Perc99 = 2
        }

        public static string Truncate(this string value, int length)
        {
            // Null, and strings of at most length characters, are returned as given. Longer
            // strings are cut to length characters plus "...", giving length + 3 characters.
            return (value != null && value.Length > length ? value.Substring(0, length) + "..." : value);
        }

        public static string TruncateWithHover(this string value, int length)
        {
            // Shortened text goes inside an abbr element whose title holds the whole HTML-encoded
            // string for hovering. The visible part is encoded too.
            return (value != null && value.Length > length ? "<abbr title='" + WebUtility.HtmlEncode(value) + "'>" + WebUtility.HtmlEncode(value.Substring(0, length)) + "...</abbr>" : value);
        }

        public static string TruncateAtWord(this string value, int length)
        {
            // The cut falls at the first space at or after position length, so "hello world" with
            // length 3 gives "hello...". The Length >= length test keeps IndexOf's start index in
            // range.
            return (value != null && value.Length >= length && value.IndexOf(" ", length) != -1 ? value.Substring(0, value.IndexOf(" ", length)) + "..." : value);
        }

        public static string LineBreakAtMaxLenght(this string value, int length)
        {
            if (value == null || value.Length < length || value.IndexOf(" ", length) == -1)
                return value;

            string result = string.Empty;

            // Each pass replaces the first space at or after position length with "{br}" and
            // continues on the remainder. For example, "aaaa bbbb cccc" with length 3 becomes
            // "aaaa{br}bbbb{br}cccc".
            while (value.Length > length)
            {
                int index = value.IndexOf(" ", length);
                // A remainder with no later space is appended whole.
                if (index == -1)
                    break;
                result += value.Substring(0, index) + "{br}";
                value = value.Substring(index + 1);
            }

            return result + value;
        }
    }
}
