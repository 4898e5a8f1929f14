/*
 * Base for one fitted species-sensitivity distribution: a subclass's FitData sets Data, Parameters
 * and Success and supplies the CDF and its inverse, and the shared methods build on these.
 * GetADValue scores the fit with the Anderson-Darling statistic. GetHC5 takes the 5% quantile and
 * adds bootstrap limits. Both read Data and the fitted parameters, so both must follow FitData.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Ecotoxicity.Business
{
    public abstract class Distribution
    {
        /// <summary>
        /// Each GetHC5 call draws this many resamples and refits every one, so it costs a thousand
        /// fits.
        /// </summary>
        private const int BootstrapSamples = 1000;

        public bool Success { get; set; }
        public double ADValue { get; set; }
        public bool BestFit { get; set; }
        public Dictionary<string, double> Parameters { get; set; }
        public SampleData Data { get; set; }
        public double Mean { get; set; }
        public double StdDev { get; set; }
        public double HC5 { get; set; }
        public double LLHC5 { get; set; }
        public double ULHC5 { get; set; }

        public abstract string DistributionName { get; }

        protected abstract Distribution CreateNewInstance();

        public abstract void FitData(SampleData data);

        public abstract double CDF(double x);

        public abstract double InverseCumulativeDistribution(double p);

        //Anderson-Darling statistic of the fitted sample against the fitted CDF; infinite when the fit did not succeed
        public void GetADValue()
        {
            ADValue = Success ? Formulas.AndersonDarlingStatistics(Data.Sample.Select(x => CDF(x)).ToArray()) : double.PositiveInfinity;
        }

        //HC5 from the fitted distribution; its limits from a parametric bootstrap:
        //samples of the same size drawn from the fit, each refitted.
        public virtual void GetHC5(string directory)
        {
            // This implementation never reads directory.
            HC5 = InverseCumulativeDistribution(0.05);

            var hc5Values = new List<double>();
            for (int i = 0; i < BootstrapSamples; i++)
            {
                var sample = new SampleData(Data.Sample.Length);
                for (int j = 0; j < sample.Sample.Length; j++)
                {
                    // Adding 0.5 keeps a draw of 0 off probability 0, where Logistic's inverse,
                    // for one, would give minus infinity.
                    sample.Sample[j] = InverseCumulativeDistribution((StaticRandom.Rand() + 0.5) / int.MaxValue);
                }
                sample.GetMean();
                sample.GetVariance();

                // A fresh instance per resample leaves this distribution's own parameters and Data
                // untouched. Resamples whose fit fails are dropped, so the limits may rest on
                // fewer than 1000 values.
                var distribution = CreateNewInstance();
                distribution.FitData(sample);
                if (distribution.Success)
                    hc5Values.Add(distribution.InverseCumulativeDistribution(0.05));
            }

            LLHC5 = Formulas.GetPercentile(5, hc5Values.ToArray());
            ULHC5 = Formulas.GetPercentile(95, hc5Values.ToArray());
        }
    }
}
