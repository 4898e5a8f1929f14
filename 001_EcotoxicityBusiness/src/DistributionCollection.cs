/*
 * Keeps the candidate distributions for a sample and picks the best-fitting one. The constructor
 * seeds eight unfitted instances in a fixed order. Fitting and scoring happen elsewhere, and
 * GetBestFit then ranks the candidates by ADValue, lowest first. The shown constructors start
 * ADValue at positive infinity, so an unscored candidate ranks after any scored one.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using Ecotoxicity.Business.Distributions;

namespace Ecotoxicity.Business
{
    public class DistributionCollection : ICollection<Distribution>
    {
        private List<Distribution> _list;

        public DistributionCollection(SampleData data, bool allDistributions = true)
        {
            _list = new List<Distribution>();

            _list.Add(new LogNormal());
            _list.Add(new Exponential());
            _list.Add(new Logistic());
            _list.Add(new Cauchy());
            _list.Add(new Weibull());
            _list.Add(new Rayleigh());
            _list.Add(new Gamma());
            _list.Add(new Gumbel());
        }

        /// <summary>
        /// Sorts the shared list in place, so enumeration order changes after the call, and returns
        /// the first entry. An empty collection throws ArgumentOutOfRangeException. List.Sort is
        /// unstable, so candidates with equal scores may come back in any order.
        /// </summary>
        public Distribution GetBestFit()
        {
            _list.Sort(new DistributionComparer());
            return _list[0];
        }

        /// <summary>
        /// Matches DistributionName exactly and case-sensitively, e.g. "Log Normal" with its space,
        /// and returns the first match or null.
        /// </summary>
        public Distribution GetDistributionByName(string distributionName)
        {
            foreach (var distribution in _list)
            {
                if(distribution.DistributionName == distributionName)
                    return distribution;
            }
            return null;
        }

        #region ICollection implementation

        public void Add(Distribution item)
        {
            _list.Add(item);
        }

        public void Clear()
        {
            _list.Clear();
        }

        public bool Contains(Distribution item)
        {
            return _list.Contains(item);
        }

        public void CopyTo(Distribution[] array, int arrayIndex)
        {
            _list.CopyTo(array, arrayIndex);
        }

        public int Count
        {
            get { return _list.Count; }
        }

        public bool IsReadOnly
        {
            get { return false; }
        }

        public bool Remove(Distribution item)
        {
            return _list.Remove(item);
        }

        #endregion

        #region IEnumerable

        public IEnumerator<Distribution> GetEnumerator()
        {
            return _list.GetEnumerator();
        }
        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
        #endregion IEnumerable
    }

    class DistributionComparer : IComparer<Distribution>
    {
        public int Compare(Distribution x, Distribution y)
        {
            // Ranks by the sign of the difference. For two unscored candidates this is infinity
            // minus infinity, which is NaN; both tests fail, so they compare equal.
            var diff = x.ADValue - y.ADValue;
            return diff > 0 ? 1 : diff < 0 ? -1 : 0;
        }
    }
}
