// Stand-in for Microsoft.Azure.Common.OData: the $filter text of a typed predicate.
using System;
using System.Linq.Expressions;

namespace Microsoft.Azure.Common.OData
{
    public static class FilterString
    {
        /// <summary>An OData $filter built from a predicate, e.g. "eventTimestamp ge '2017-01-01T00:00:00Z'".</summary>
        public static string Generate<T>(Expression<Func<T, bool>> filter)
        {
            return Microsoft.Rest.Azure.OData.FilterString.Generate(filter);
        }
    }
}
