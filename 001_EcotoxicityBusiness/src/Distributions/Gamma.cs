/*
 * Fits a gamma distribution by maximum likelihood to the positive values only. Brent's root finder
 * solves for the shape, and the rate follows from the mean. The CDF and its inverse call MathNet's
 * gamma with this shape and rate.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using MathNet.Numerics;
using MathNet.Numerics.RootFinding;

namespace Ecotoxicity.Business.Distributions
{
    public class Gamma : Distribution
    {
        public double Shape { get; set; }
        public double Rate { get; set; }

        #region public propeties

        public override string DistributionName
        {
            get
            {
                return "Gamma";
            }
        }

        #endregion

        public Gamma()
        {
            this.Success = false;
            this.ADValue = double.PositiveInfinity;
            this.BestFit = false;
            this.Parameters = new Dictionary<string, double>();
        }

        protected override Distribution CreateNewInstance()
        {
            return new Gamma();
        }

        //Maximum likelihood on the values in the support (x > 0), as Weibull skips the others:
        //the shape solves ln(shape) - digamma(shape) = ln(mean) - mean(ln x); rate = shape / mean
        public override void FitData(SampleData data)
        {
            this.Data = data;
            // With no positive value the array becomes a single NaN instead of staying empty, so
            // Average does not throw and the NaN makes the fit fail.
            double[] sample = data.Sample.Where(x => x > 0).DefaultIfEmpty(double.NaN).ToArray();
            double mean = sample.Average();
            // By Jensen's inequality s is never negative, and it is 0 only when all kept values
            // are equal. Since ln k − digamma(k) falls toward 0 as k grows, a root exists only for
            // s > 0.
            double s = Math.Log(mean) - sample.Average(x => Math.Log(x));

            double shape = double.NaN;
            this.Success = !double.IsNaN(s) && Brent.TryFindRoot(k => Math.Log(k) - SpecialFunctions.DiGamma(k) - s, 1e-8, 1e8, 1e-12, 1000, out shape);

            this.Shape = shape;
            // For the test sample, shape 16.0286 and rate 9.1723 give back its mean: 16.0286 /
            // 9.1723 ≈ 1.7475.
            this.Rate = shape / mean;
            this.Parameters.Clear();
            this.Parameters.Add("shape", this.Shape);
            this.Parameters.Add("rate", this.Rate);

            this.Mean = mean;
            this.StdDev = Math.Sqrt(this.Shape) / this.Rate;
        }

        public override double CDF(double x)
        {
            // Values at or below 0 get probability 0, so a sample holding one ends with an
            // infinite Anderson-Darling statistic, as the tests check.
            return x > 0 ? MathNet.Numerics.Distributions.Gamma.CDF(this.Shape, this.Rate, x) : 0;
        }

        public override double InverseCumulativeDistribution(double p)
        {
            return MathNet.Numerics.Distributions.Gamma.InvCDF(this.Shape, this.Rate, p);
        }
    }
}
