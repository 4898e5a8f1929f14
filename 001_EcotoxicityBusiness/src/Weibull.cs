/*
 * Fits a two-parameter Weibull distribution by maximum likelihood. FitData builds the negative
 * log-likelihood as a symbolic FuncLib function of lambda and k, minimises it with BFGS, and
 * derives Mean and StdDev from the result. CDF, InverseCumulativeDistribution and Density then use
 * Lambda and K. The other constructor takes k before lambda and sets the same fields without any
 * data.
 */
using System;
using System.Collections.Generic;
using FuncLib.Functions;
using FuncLib.Optimization;
using MathNet.Numerics;
using MathNet.Numerics.Distributions;

namespace Ecotoxicity.Business
{
    public class Weibull : Distribution
    {
        public double Lambda { get; set; }
        public double K { get; set; }


        public override string DistributionName
        {
            get { return "Weibull"; }
        }

        public Weibull()
        {
            this.Success = false;
            this.ADValue = double.PositiveInfinity;
            this.BestFit = false;
            this.Parameters = new Dictionary<string, double>();
        }

        public Weibull( double k, double lambda)
            : this()
        {
            this.K = k;
            this.Lambda = lambda;
            this.Parameters.Clear();
            this.Parameters.Add("lambda", this.Lambda);
            this.Parameters.Add("k", K);

            #region Calculate mean and stddev
            this.Mean = this.Lambda * SpecialFunctions.Gamma(1 + 1/this.K);
            this.StdDev = Math.Sqrt(Math.Pow(this.Lambda, 2)*SpecialFunctions.Gamma(1 + 2/this.K) - Math.Pow(this.Mean, 2));
            #endregion

            this.Success = true;
        }

        protected override Distribution CreateNewInstance()
        {
            return new Weibull();
        }

        public override void FitData(SampleData data)
        {
            this.Data = data;

            var lambda = new Variable("lambda");
            var k = new Variable("k");

            Function likelihood = 0;
            // Negative values are left out of the likelihood, so they do not affect the fit.
            foreach (double x in data.Sample)
            {
                if(x >= 0)
                    likelihood -= Function.Log(k / lambda * Function.Pow(x / lambda, k - 1) * Function.Exp(
                        -Function.Pow(x / lambda, k)
                        ));
            }


            var optimizer = new BfgsOptimizer();
            optimizer.Variables.Add(lambda, k);
            optimizer.MaxIterations = 1000;
            optimizer.ObjectiveFunction = likelihood;

            

            // Prepare runs after the variables and objective are set and before Run. The search
            // starts at lambda = data.Mean, which the caller must have computed, and at k = 1, the
            // exponential case.
            optimizer.Prepare();
            var result = optimizer.Run(lambda | data.Mean, k | 1);

            this.Lambda = result.OptimalPoint[lambda];
            this.K = result.OptimalPoint[k];
            this.Parameters.Clear();
            this.Parameters.Add("lambda", this.Lambda);
            this.Parameters.Add("k", this.K);

            #region Calculate mean and stddev

            // Mean = λΓ(1+1/k) and variance = λ²Γ(1+2/k) − mean². For example, k = 1 and λ = 2
            // give mean 2 and variance 8 − 4 = 4, so StdDev is 2.
            this.Mean = this.Lambda * SpecialFunctions.Gamma(1 + 1 / this.K);
            this.StdDev = Math.Sqrt(Math.Pow(this.Lambda, 2) * SpecialFunctions.Gamma(1 + 2 / this.K)- Math.Pow(this.Mean, 2));
            #endregion

            // Parameters, Mean and StdDev are kept even when the run fails; only Success tells the
            // caller.
            if (result.Status && !Double.IsNaN(result.OptimalValue))
            {
                this.Success = true;
            }
            else
            {
                this.Success = false;
            }

            

        }

        public override double CDF(double x)
        {
            double retVal;

            if(x >= 0)
                retVal = 1 - Math.Exp(-Math.Pow(x / this.Lambda, this.K));
            else
                retVal = 0;
            return retVal;
        }

        public override double InverseCumulativeDistribution(double p)
        {
            // Example: λ = 2, k = 1 and p = 0.5 give 2 ln 2 ≈ 1.386.
            return this.Lambda*Math.Pow(-Math.Log(1 - p), 1/this.K);
        }

        /// <summary>
        /// Weibull probability density, which is 0 below zero.
        /// </summary>
        public double Density(double x)
        {
            double retVal;
            if (x >= 0)
                retVal = this.K / this.Lambda*Math.Pow(x / this.Lambda, this.K - 1)*Math.Exp(-Math.Pow(x / this.Lambda, this.K));
            else
                retVal = 0;
            return retVal;
        }
    }
}
