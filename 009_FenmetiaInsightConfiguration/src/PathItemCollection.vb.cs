/*
 * Parses a semicolon-separated path string into a list of PathItem values, each parsed with the
 * given default schema.
 */
using System;
using System.Collections.Generic;

namespace Fenmetia.Insight.Configuration
{
    public class PathItemCollection : List<PathItem>
    {
        private PathItemCollection()
        {
        }

        public PathItemCollection(IEnumerable<PathItem> pathItems)
            : base(pathItems)
        {
        }

        public static PathItemCollection Parse(string paths, string defaultSchema)
        {
            // Null or empty input throws ArgumentNullException. "a;b" yields two items, and a
            // trailing ';' passes an empty piece to PathItem.Parse.
            if (string.IsNullOrEmpty(paths))
            {
                throw new ArgumentNullException("paths");
            }
            var returnValue = new PathItemCollection();
            foreach (var path in paths.Split(';'))
            {
                returnValue.Add(PathItem.Parse(path, defaultSchema));
            }

            return returnValue;
        }
    }
}
