/*
 * Fits an exponential distribution by matching its mean: the rate is the reciprocal of the sample
 * mean, so a mean of 4 gives lambda 0.25 and a standard deviation of 4. FitData reads data.Mean as
 * already computed, so the caller must fill it first, e.g. through SampleData.GetMean. An unset
 * mean is 0, and the fit is then refused.
 */
using System.Collections.Generic;
using FuncLib.Functions;
using FuncLib.Optimization;
using MathNet.Numerics;
using MathNet.Numerics.Distributions;

namespace Ecotoxicity.Business.Distributions
{
    public class Exponential : Distribution
    {
        public double Lambda { get; set; }

        #region public propeties

        public override string DistributionName
        {
            get
            {
                return "Exponential";
            }
        }

        #endregion

        public Exponential()
        {
            this.Success = false;
            this.ADValue = double.PositiveInfinity;
            this.BestFit = false;
            this.Parameters = new Dictionary<string, double>();
        }

        protected override Distribution CreateNewInstance()
        {
            return new Exponential();
        }

        public override void FitData(SampleData data)
        {
            this.Data = data;
            //no positive mean gives no exponential fit (as Gamma and Weibull fit only their support)
            this.Success = data.Mean > 0;
            // On refusal the earlier Mean, Lambda and Parameters are left as they were.
            if (!this.Success)
                return;
            MathNet.Numerics.Distributions.Exponential newExponential = new MathNet.Numerics.Distributions.Exponential(1.0 / data.Mean);

            this.Mean = data.Mean;
            this.StdDev = newExponential.StdDev;

            this.Lambda = 1 / this.Mean;

            this.Parameters.Clear();
            this.Parameters.Add("lambda", 1/this.Mean);
        }


        /// <summary>
        /// Uses 1/Mean while the inverse uses Lambda; FitData sets both from the same mean, so the
        /// two agree after a successful fit.
        /// </summary>
        public override double CDF(double x)
        {
            return MathNet.Numerics.Distributions.Exponential.CDF(1.0 / this.Mean, x);
        }

        public override double InverseCumulativeDistribution(double p)
        {
            return MathNet.Numerics.Distributions.Exponential.InvCDF(this.Lambda, p);
        }
    }
}
