/*
 * xUnit tests that fit every distribution of a DistributionCollection to a fixed twelve-value
 * log10 sample and compare parameters, Anderson-Darling statistics and CDF round trips with
 * precomputed figures. Further cases check which fits fail or rank last on values outside their
 * support, that the lowest statistic wins, the k-table HC5 of the log normal and the bootstrap
 * limits. Each fit goes through Fitted, which keeps the order FitData then GetADValue.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Ecotoxicity.Business;
using Ecotoxicity.Business.Distributions;
using Xunit;

namespace Ecotoxicity.Business.Tests
{
    // Expected figures worked out offline with numpy/scipy (L-moments from their pairwise definitions,
    // maximum-likelihood fits, Anderson-Darling of each fitted CDF, noncentral-t k values).
    public class DistributionTests
    {
        // log10 of twelve toxicity values
        static readonly double[] Sample = { 1.08, 1.20, 1.34, 1.41, 1.54, 1.68, 1.76, 1.98, 2.08, 2.15, 2.26, 2.49 };

        /// <summary>
        /// Calculations.GetkValue reads kvalues.txt from this folder beside the test binaries, so
        /// the table has to be copied to the output.
        /// </summary>
        static readonly string KTableDirectory = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data");

        static SampleData Data(params double[] sample)
        {
            // Calling with no arguments gives the shared sample, so this helper cannot build an
            // empty sample.
            if (sample.Length == 0) sample = Sample;
            var data = new SampleData(sample.Length);
            Array.Copy(sample, data.Sample, sample.Length);
            // Mean and variance are prepared here, as Program does before fitting.
            data.GetMean();
            data.GetVariance();
            return data;
        }

        static Distribution Fitted(Distribution distribution, SampleData data = null)
        {
            distribution.FitData(data ?? Data());
            distribution.GetADValue();
            return distribution;
        }

        [Fact]
        public void LMomentsOfASample()
        {
            // l2 = sum over pairs (x(i) - x(j)) / (n (n-1)); l3 = mean over triples of (x3 - 2 x2 + x1) / 3
            Assert.Equal(1.7475, new LMoment(Sample, 1).Value, 12);
            Assert.Equal(0.2687121212121212, new LMoment(Sample, 2).Value, 12);
            Assert.Equal(0.0068636363636364, new LMoment(Sample, 3).Value, 12);
            Assert.Equal(0.0016919191919182, new LMoment(Sample, 4).Value, 12);
        }

        [Fact]
        public void EachDistributionFitsWithItsCdfAndInverse()
        {
            // Comparisons go by position, so they rely on Parameters enumerating in the order each
            // FitData adds its entries.
            var expected = new Dictionary<string, double[]>
            {
                // parameters in the order of Parameters, then the Anderson-Darling statistic
                { "Log Normal", new[] { 1.7475, 0.44859629553044283, 0.17641204144403666 } },
                { "Exponential", new[] { 0.5722460658082976, 3.123591282824492 } },
                { "Logistic", new[] { 1.7475, 0.2687121212121213, 0.2039876918625847 } },
                { "Cauchy", new[] { 1.71917233, 0.32441732, 0.3814874757526763 } },
                { "Weibull", new[] { 1.9161025740146007, 4.59321445030055, 0.19792745121827515 } },
                { "Rayleigh", new[] { 0.7320116651532812, 0.8300594313835324, 0.15522459097936014 } },
                { "Gamma", new[] { 16.028574488276966, 9.172288691431742, 0.20678275144810243 } },
                { "Gumbel", new[] { 1.5237310082726476, 0.38766964469948145, 0.21895645924207763 } },
            };
            var distributions = new DistributionCollection(Data());
            Assert.Equal(8, distributions.Count);
            foreach (var distribution in distributions)
            {
                Fitted(distribution);
                Assert.True(distribution.Success, distribution.DistributionName);
                var figures = expected[distribution.DistributionName];
                var parameters = new List<double>(distribution.Parameters.Values);
                Assert.Equal(figures.Length - 1, parameters.Count);
                for (int i = 0; i < parameters.Count; i++)
                    Assert.True(Math.Abs(parameters[i] / figures[i] - 1) < 1e-5, distribution.DistributionName + " " + parameters[i]);
                Assert.True(Math.Abs(distribution.ADValue / figures[figures.Length - 1] - 1) < 1e-4, distribution.DistributionName + " AD " + distribution.ADValue);
                // A CDF that does not invert its own quantile function to nine decimals fails
                // here.
                foreach (var p in new[] { 0.05, 0.5, 0.9 })
                    Assert.Equal(p, distribution.CDF(distribution.InverseCumulativeDistribution(p)), 9);
            }

            // a low outlier below Rayleigh's eta (-0.0243): CDF 0 there, so the Anderson-Darling statistic is infinite
            var rayleigh = Fitted(new Rayleigh(), Data(-0.4, 0.9, 1.0, 1.1, 1.2, 1.3, 1.4, 1.5));
            Assert.Equal(0, rayleigh.CDF(-0.4));
            Assert.Equal(double.PositiveInfinity, rayleigh.ADValue);
        }

        [Fact]
        public void FitsOutsideTheirSupportRankLast()
        {
            // log10 of 0.45, 3.2, 8, 15, 27, 46, 90, 160, 300 ug/L: Exponential, Weibull and Gamma (fitted on x > 0) give CDF 0
            // to the negative value; the best fit is Logistic (mu l1, s l2), HC5 = mu + s ln(0.05 / 0.95)
            var data = Data(Math.Log10(0.45), Math.Log10(3.2), Math.Log10(8), Math.Log10(15), Math.Log10(27), Math.Log10(46),
                Math.Log10(90), Math.Log10(160), Math.Log10(300));
            var distributions = new DistributionCollection(data);
            foreach (var distribution in distributions)
                Fitted(distribution, data);
            Distribution best = distributions.GetBestFit();
            // Assert.Equal compares sequences in order, so this also fixes the order of these
            // three in the collection.
            Assert.Equal(new[] { "Exponential", "Weibull", "Gamma" }, distributions.Where(d => double.IsPositiveInfinity(d.ADValue)).Select(d => d.DistributionName));
            Assert.Equal("Logistic", best.DistributionName);
            best.GetHC5(KTableDirectory);
            Assert.Equal(-0.2228144727993271, best.HC5, 9);
            // The bootstrap limits are random, so only their order around HC5 is checked.
            Assert.True(best.LLHC5 < best.HC5 && best.HC5 < best.ULHC5);

            // no value in its support: the fit fails and keeps an infinite statistic
            var gamma = Fitted(new Gamma(), Data(-0.5, -0.2));
            // With no positive value, Gamma's sample turns into a single NaN, so the root search
            // is skipped and Success stays false; GetADValue then sets infinity.
            Assert.False(gamma.Success);
            Assert.Equal(double.PositiveInfinity, gamma.ADValue);
            // no positive mean: no exponential fit, no exception
            var exponential = Fitted(new Exponential(), Data(-1.9, -0.5, 0.2));
            Assert.False(exponential.Success);
            Assert.Equal(double.PositiveInfinity, exponential.ADValue);
        }

        [Fact]
        public void BestFitIsTheLowestAndersonDarling()
        {
            var distributions = new DistributionCollection(Data());
            foreach (var distribution in distributions)
                Fitted(distribution);
            // Of the expected statistics above, Rayleigh's 0.155 is the lowest, ahead of Log
            // Normal's 0.176.
            Assert.Equal("Rayleigh", distributions.GetBestFit().DistributionName);
            Assert.IsType<Gamma>(distributions.GetDistributionByName("Gamma"));
            // A name with no distribution in the collection gives null rather than an exception.
            Assert.Null(distributions.GetDistributionByName("Normal"));
        }

        [Fact]
        public void LogNormalHC5FromTheKTable()
        {
            // k = t'(q; 11, 1.645 sqrt 12) / sqrt 12 for q = 0.95, 0.5, 0.05
            Assert.Equal(2.736343, Calculations.GetkValue("Lower", 12, KTableDirectory), 6);
            var logNormal = Fitted(new LogNormal());
            logNormal.GetHC5(KTableDirectory);
            // Each value is the mean minus k times the fitted spread. The Lower k, the largest,
            // gives the lower limit; the Median k gives the HC5 (1.7475 − 1.69096 × 0.44860 ≈
            // 0.9889); the Upper k gives the upper limit.
            Assert.Equal(1.7475 - 2.736342505807188 * 0.44859629553044283, logNormal.LLHC5, 5);
            Assert.Equal(1.7475 - 1.6909591113029065 * 0.44859629553044283, logNormal.HC5, 5);
            Assert.Equal(1.7475 - 1.0624678351232106 * 0.44859629553044283, logNormal.ULHC5, 5);
            // sizes outside the table have no k
            Assert.True(double.IsNaN(Calculations.GetkValue("Median", 101, KTableDirectory)));
        }

        [Fact]
        public void BootstrapHC5Limits()
        {
            var logistic = Fitted(new Logistic());
            logistic.GetHC5(KTableDirectory);
            // mu + s ln(0.05 / 0.95); limits from 5 simulated bootstraps of 1000: 0.50-0.54 and 1.31-1.34
            Assert.Equal(0.9562935561285326, logistic.HC5, 9);
            // The ranges leave slack around the spreads noted above because each call draws new
            // resamples.
            Assert.InRange(logistic.LLHC5, 0.42, 0.62);
            Assert.InRange(logistic.ULHC5, 1.22, 1.42);

            var weibull = Fitted(new Weibull());
            weibull.GetHC5(KTableDirectory);
            // Weibull's limits are checked only for their order around its HC5.
            Assert.True(weibull.LLHC5 < weibull.HC5 && weibull.HC5 < weibull.ULHC5);
        }
    }
}
