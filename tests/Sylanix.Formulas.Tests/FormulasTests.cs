/*
 * Checks the statistics, significance-test and string helpers that Formulas exposes statically
 * against figures worked out by hand. Each test method targets one group of helpers. The
 * significance tests return an sbyte: 1 when the first value is significantly higher, -1 when it
 * is lower and 0 otherwise. The Levels helper runs one test at the 90, 95 and 99 % levels, so a
 * single array comparison shows where a z value stops counting.
 */
using System;
using System.Collections.Generic;
using Xunit;
using static Sylanix.Formulas.Formulas;

namespace Sylanix.Formulas.Tests
{
    public class FormulasTests
    {
        [Fact]
        public void RangeMeanAndMedian()
        {
            // Range is the largest value minus the smallest: 9 - 1 = 8, and for doubles 4.0 -
            // (-1.5) = 5.5; the final 12 is the number of decimal places compared.
            Assert.Equal(8, Range(new List<int> { 3, 9, 1, 4 }));
            Assert.Equal(5.5, Range(new List<double> { 2.5, -1.5, 4.0 }), 12);
            // The integer mean still comes back as a double: (3 + 9 + 1 + 4) / 4 = 17 / 4 = 4.25.
            Assert.Equal(4.25, Mean(new List<int> { 3, 9, 1, 4 }), 12);
            Assert.Equal(5.0 / 3, Mean(new List<double> { 2.5, -1.5, 4.0 }), 12);
            // Median sorts first: an odd count takes the middle value (1, 3, 7 gives 3), an even
            // count averages the two middle ones (1, 3, 4, 9 gives (3 + 4) / 2 = 3.5).
            Assert.Equal(3.0, Median(new List<int> { 7, 1, 3 }));
            Assert.Equal(3.5, Median(new List<int> { 9, 1, 3, 4 }));
            Assert.Equal(2.5, Median(new List<double> { 4.0, -1.5, 2.5 }));
            // Sorted -1.5, -0.5, 2.5, 4.0, so the median is (-0.5 + 2.5) / 2 = 1.0.
            Assert.Equal(1.0, Median(new List<double> { 4.0, -1.5, 2.5, -0.5 }));
        }

        // Result at 90, 95 and 99 %.
        static sbyte[] Levels(Func<ConfidenceLevel, sbyte> test)
        {
            // The order 90, 95, 99 % must match the expected arrays, which fit the usual two-sided
            // critical values 1.645, 1.96 and 2.576: z = 2.01 passes the first two levels only.
            return new[] { test(ConfidenceLevel.Perc90), test(ConfidenceLevel.Perc95), test(ConfidenceLevel.Perc99) };
        }

        [Fact]
        public void SignificanceTestsAtEachLevelAndMinimumN()
        {
            // Two-proportion z-test with pooled p (proportions 0-1): 60 % vs 50 %, n 200 each: z = 2.01; 42 % vs 50 %, n 250 each: z = -1.79
            Assert.Equal(new sbyte[] { 1, 1, 0 }, Levels(c => IndependentSigDiffBetw2Perc(0.60, 0.50, 200, 200, c)));
            Assert.Equal(new sbyte[] { -1, 0, 0 }, Levels(c => IndependentSigDiffBetw2Perc(0.42, 0.50, 250, 250, c)));
            // the same figures as dependent samples, unpooled p(1-p)/n: z = 2.02 and -1.80; 90 % vs 50 %, n 20 each: z = 3.07
            Assert.Equal(new sbyte[] { 1, 1, 0 }, Levels(c => DependentSigDiffBetw2Perc(0.60, 0.50, 200, 200, c)));
            Assert.Equal(new sbyte[] { -1, 0, 0 }, Levels(c => DependentSigDiffBetw2Perc(0.42, 0.50, 250, 250, c)));
            // z = 3.07 clears even 2.576, but n = 20 only counts because minN is lowered to 20.
            Assert.Equal(new sbyte[] { 1, 1, 1 }, Levels(c => DependentSigDiffBetw2Perc(0.9, 0.5, 20, 20, c, 20)));
            // two means with pooled standard deviation: z = 2.24 and -1.80
            Assert.Equal(new sbyte[] { 1, 1, 0 }, Levels(c => IndependentSigDiffBetw2Means(5.0, 4.65, 100, 100, 1.2, 1.0, c)));
            Assert.Equal(new sbyte[] { -1, 0, 0 }, Levels(c => IndependentSigDiffBetw2Means(4.0, 4.4, 80, 80, 1.3, 1.5, c)));
            // a group's proportion against the total's, pooling the 0/1 standard deviations sqrt(p(1-p)):
            // 60 % of 180 vs 50 % of 1000: z = 2.48; 42 % of 150: z = -1.83; 55 % of 100: z = 0.95
            Assert.Equal(new sbyte[] { 1, 1, 0 }, Levels(c => SigDiffBetwMeanAndTotal(0.60, 0.50, 180, 1000, c)));
            Assert.Equal(new sbyte[] { -1, 0, 0 }, Levels(c => SigDiffBetwMeanAndTotal(0.42, 0.50, 150, 1000, c)));
            Assert.Equal(new sbyte[] { 0, 0, 0 }, Levels(c => SigDiffBetwMeanAndTotal(0.55, 0.50, 100, 1000, c)));

            // clear differences on 20 respondents count only once minN allows 20
            Assert.Equal(0, IndependentSigDiffBetw2Perc(0.9, 0.1, 20, 20));
            Assert.Equal(1, IndependentSigDiffBetw2Perc(0.9, 0.1, 20, 20, minN: 20));
            Assert.Equal(0, DependentSigDiffBetw2Perc(0.9, 0.1, 20, 20));
            Assert.Equal(1, DependentSigDiffBetw2Perc(0.9, 0.1, 20, 20, minN: 20));
            Assert.Equal(0, IndependentSigDiffBetw2Means(5.0, 4.0, 20, 20, 1.0, 1.0));
            Assert.Equal(1, IndependentSigDiffBetw2Means(5.0, 4.0, 20, 20, 1.0, 1.0, minN: 20));
            Assert.Equal(0, SigDiffBetwMeanAndTotal(0.9, 0.5, 20, 1000));
            Assert.Equal(1, SigDiffBetwMeanAndTotal(0.9, 0.5, 20, 1000, minN: 20));
        }

        [Fact]
        public void StringHelpers()
        {
            // Truncate keeps the first n characters and adds "..." only when the string is longer;
            // a null string comes back as null.
            Assert.Equal("abcde...", "abcdefgh".Truncate(5));
            Assert.Equal("abc", "abc".Truncate(5));
            Assert.Null(((string)null).Truncate(5));
            Assert.Equal("<abbr title='abcdefgh'>abcde...</abbr>", "abcdefgh".TruncateWithHover(5));
            Assert.Equal("abc", "abc".TruncateWithHover(5));
            // Both the title and the shortened text are HTML-encoded, and the cut is made on the
            // raw text: "Tom's" is five characters before the apostrophe becomes &#39;.
            Assert.Equal("<abbr title='Tom&#39;s &lt;b&gt;'>Tom&#39;s...</abbr>", "Tom's <b>".TruncateWithHover(5));
            // The cut does not split a word: six characters end inside "quick", so the whole word
            // is kept before the "...".
            Assert.Equal("the quick...", "the quick brown fox".TruncateAtWord(6));
            Assert.Equal("the quick", "the quick".TruncateAtWord(6));
            // The expected output fits a break that replaces the next space once a line reaches 5
            // characters: "the" (3) continues, "the quick" (9) breaks, "brown" (5) breaks, and
            // "fox jumps" runs to the end. The break is the literal token {br}.
            Assert.Equal("the quick{br}brown{br}fox jumps", "the quick brown fox jumps".LineBreakAtMaxLenght(5));
            Assert.Equal("the quick", "the quick".LineBreakAtMaxLenght(6));
        }
    }
}
