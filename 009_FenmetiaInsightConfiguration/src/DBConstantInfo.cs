/*
 * Describes a configuration constant serialized as an XML Constant element, whose Query child is
 * held in a QueryInfo that is writable for serialization and read-only through IDBConstant.
 */
using System;
using System.Xml;
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration
{
    [XmlRoot("Constant")]
    public class DBConstantInfo : NamedConfigurationNode, IDBConstant
    {
        [CLSCompliant(false)]
        protected QueryInfo _query;
        [XmlElement("Query")]
        public QueryInfo Query
        {
            get { return this._query; }
            set { this._query = value; }
        }
        QueryInfo IDBConstant.Query {  get { return this.Query; } }
    }
}
