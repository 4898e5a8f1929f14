/*
 * Sorts a copy of the sample, so the caller's array is left as it was. Orders 1 and 2 give the
 * values that Logistic and Gumbel take as location and scale.
 */
using System;
using MathNet.Numerics;

namespace Ecotoxicity.Business
{
    //Sample L-moment of the given order (1 = mean, 2 = L-scale, ...) from the unbiased
    //probability-weighted moments b_k of the ordered sample.
    public class LMoment
    {
        public double Value { get; private set; }

        public LMoment(double[] sample, int order)
        {
            var sorted = (double[])sample.Clone();
            Array.Sort(sorted);
            int n = sorted.Length;
            int r = order - 1;

            for (int k = 0; k <= r; k++)
            {
                double b = 0;
                for (int j = k; j < n; j++)
                {
                    double weight = 1;
                    for (int i = 1; i <= k; i++)
                    {
                        // The product equals C(j, k) / C(n − 1, k) for zero-based j; for example,
                        // it is j / (n − 1) when k = 1.
                        weight *= (double)(j - i + 1) / (n - i);
                    }
                    b += weight * sorted[j];
                }
                b /= n;

                double sign = (r - k) % 2 == 0 ? 1 : -1;
                // lambda(r+1) = sum over k of (−1)^(r−k) C(r, k) C(r+k, k) b_k; for order 2 this
                // is 2 b1 − b0.
                Value += sign * SpecialFunctions.Binomial(r, k) * SpecialFunctions.Binomial(r + k, k) * b;
            }
        }
    }
}
