/*
 * Wraps another metadata filter as a configuration node. Exclude, SchemaMask and ObjectMask are
 * read straight from the wrapped instance on each access. ToString joins the two masks into one
 * dotted name.
 */
using Fenmetia.Insight.Interfaces.Excel;


namespace Fenmetia.Insight.Configuration
{

    public class MetaDataFilter : ConfigurationNode, IMetaDataFilter
    {

        private IMetaDataFilter _metaDataFilter;

        public MetaDataFilter(IMetaDataFilter metaDataFilter)
        {
            _metaDataFilter = metaDataFilter;
        }

        public override string ToString()
        {
            string name = SchemaMask;
            // The dot goes in only when both masks are non-empty. For example, "sales" and
            // "Orders" give "sales.Orders", while "sales" and an empty object mask give just
            // "sales".
            if (!string.IsNullOrEmpty(SchemaMask) && !string.IsNullOrEmpty(ObjectMask))
                name += ".";
            name += ObjectMask;
            return name;
        }

        #region IMetaDataFilter Members

        public bool Exclude
        {
            get { return _metaDataFilter.Exclude; }
        }

        public string SchemaMask
        {
            get { return _metaDataFilter.SchemaMask; }
        }

        public string ObjectMask
        {
            get { return _metaDataFilter.ObjectMask; }
        }

        #endregion

    }
}
