/*
 * Fits a normal distribution to the sample values as given, using their mean and (n−1) sample
 * standard deviation. It derives HC5 and its lower and upper limits as the mean minus a tabulated
 * factor times the standard deviation. FitData has to run before GetHC5, which reads the stored
 * Data for the sample size. No logarithm is taken here, so CDF and quantiles are in the units of
 * the incoming values.
 */
using System;
using System.Collections.Generic;
using MathNet.Numerics.Distributions;

namespace Ecotoxicity.Business.Distributions
{
    public class LogNormal : Distribution
    {
        #region public propeties

        public override string DistributionName
        {
            get
            {
                return "Log Normal";
            }
        }

        #endregion

        public LogNormal()
        {
            this.Success = false;
            this.ADValue = double.PositiveInfinity;
            this.BestFit = false;
            this.Parameters = new Dictionary<string, double>();
        }

        protected override Distribution CreateNewInstance()
        {
            return new LogNormal();
        }

        public override void FitData(SampleData data )
        {
            this.Data = data;
            // Works on a copy so that the Mean and Variance computed below are not written into
            // the caller's SampleData.
            var logNormal = new SampleData(data.Sample.Length);
            for (int i = 0; i < data.Sample.Length; i++)
            {
                logNormal.Sample[i] = data.Sample[i];
            }

            // Success is set for any sample, even one of a single value, where the variance is 0/0
            // and StdDev is NaN.
            this.Success = true;
            logNormal.GetMean();
            logNormal.GetVariance();
            var normal = new Normal(logNormal.Mean, Math.Sqrt(logNormal.Variance));

            this.Mean = logNormal.Mean;
            this.StdDev = Math.Sqrt(logNormal.Variance);
            this.Parameters.Clear();
            this.Parameters.Add("mean", this.Mean);
            this.Parameters.Add("stddev", this.StdDev);

            this.Success = true;
        }


        public override double CDF(double x)
        {
            Normal normal = new Normal(Mean, StdDev);
            return normal.CumulativeDistribution(x);
        }

        public override void GetHC5(string directory)
        {
            

            // Example: Mean 2, StdDev 0.5 and a factor of 2 give 2 − 1 = 1; a larger factor gives
            // a lower value.
            LLHC5 = Mean - Calculations.GetkValue("Lower", Data.Sample.Length, directory) * StdDev;
            HC5 = Mean - Calculations.GetkValue("Median", Data.Sample.Length, directory) * StdDev;
            ULHC5 = Mean - Calculations.GetkValue("Upper", Data.Sample.Length, directory) * StdDev;
        }

        public override double InverseCumulativeDistribution(double p)
        {
            return Normal.InvCDF(this.Mean, this.StdDev, p);
        }
    }
}
