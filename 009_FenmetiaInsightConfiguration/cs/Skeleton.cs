namespace Fenmetia.Insight.Configuration
{
    using System;
    using System.Collections.Generic;
    public class Connection : NamedConfigurationNode { public Connection(ConnectionInfo info) {} }
    public class Query : NamedConfigurationNode { public Query(QueryInfo info) {} public Query(QueryInfo info, bool b) {} public Query(string s) {} }
    public class QueryItem { }
    public class Relationship : NamedConfigurationNode { public Relationship(IRelationship r) {} }
    public class RelationshipInfo : NamedConfigurationNode { }
    public class QueryBuilderContext { }
    public class SQLTable { }
    public class SQLTableCollection { }
    public class Table : XDIFObjectBase { }
    public class SortItem : QueryItem { }
    public class SelectItem : QueryItem { }
    public class SelectItemCollection : QueryItemCollection<SelectItem> { }
    public class PathItem { }
    public class TableNameStringComparer { }
    public class QueryItemComparer { }
    public class DBConstant : NamedConfigurationNode { }
}
