/*
 * Resolves which FROM-clause source, metadata object and metadata field a query column item refers
 * to, and then edits that item's alias, sort, selection and conditions. The constructor walks the
 * owning select query's FROM clause once, storing what it finds in the DataSource, MetadataItem
 * and MetadataField properties. GetFieldName and GetAlias then fall back through those three in
 * order, from most specific to least, down to the item's raw expression text.
 * ConvertToPrefetchItem swaps the item's condition for a wider range built from a parameter's
 * value, and SetProperties applies an alias plus either selection or a sort direction.
 */
using ActiveDatabaseSoftware.ActiveQueryBuilder;
using Fenmetia.Insight.Interfaces.Excel;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace Fenmetia.Insight.Configuration
{

    public class CriteriaItemManager
    {
        /// <summary>
        /// The wrapped column item, fixed for the manager's lifetime; every lookup and edit goes
        /// through it.
        /// </summary>
        private readonly QueryColumnListItem _criteriaItem;

        public QueryColumnListItem CriteriaItem
        {
            get
            {
                return _criteriaItem;
            }
        }

        /// <summary>
        /// Passed to every helper that compares or strips names, so one setting governs all
        /// matching here.
        /// </summary>
        private readonly bool _caseSensitive;

        public bool CaseSensitive
        {
            get
            {
                return _caseSensitive;
            }
        }

        /// <summary>
        /// The select query that owns the item; its FROM clause is the only place sources are
        /// searched.
        /// </summary>
        private readonly UnionSubQuery _selectQuery;

        public UnionSubQuery SelectQuery
        {
            get
            {
                return _selectQuery;
            }
        }

        public MetadataContainer MetadataContainer
        {
            get
            {
                // Null when the item has no query builder; that null is passed on to the
                // metadata-object lookup.
                return CriteriaItem.QueryBuilder == null ? null : CriteriaItem.QueryBuilder.MetadataContainer;
            }
        }

        /// <summary>
        /// Set during construction by the FROM-clause search, or taken from the column's expression
        /// tree when that search finds nothing.
        /// </summary>
        private MetadataField _MetadataField;

        public MetadataField MetadataField
        {
            get
            {
                return _MetadataField;
            }
            set
            {
                _MetadataField = value;
            }
        }

        /// <summary>
        /// Stays null for subquery sources and when a table source has no matching metadata object.
        /// </summary>
        private MetadataItem _MetadataItem;

        public MetadataItem MetadataItem
        {
            get
            {
                return _MetadataItem;
            }
            set
            {
                _MetadataItem = value;
            }
        }

        private DataSource _DataSource;

        public DataSource DataSource
        {
            get
            {
                return _DataSource;
            }
            set
            {
                _DataSource = value;
            }
        }

        /// <summary>
        /// Throws ArgumentNullException for a null item, then resolves the item's source right
        /// away, so the properties are filled once construction returns.
        /// </summary>
        public CriteriaItemManager(QueryColumnListItem criteriaItem, bool caseSensitive)
        {
            if (criteriaItem == null)
            {
                throw new System.ArgumentNullException("criteriaItem");
            }

            _criteriaItem = criteriaItem;
            _caseSensitive = caseSensitive;

            // Assumes the item's owner's owner is a UnionSubQuery; any other owner makes this cast
            // throw InvalidCastException.
            _selectQuery = (UnionSubQuery)criteriaItem.Owner.Owner;

            PopulateSourceProperties();
        }

        /// <summary>
        /// The FROM-clause search runs first, so a field bound to a concrete source wins over the
        /// one recorded on the column's expression tree.
        /// </summary>
        private void PopulateSourceProperties()
        {
            PopulateSourceProperties(SelectQuery.FromClause);

            if (MetadataField == null)
            {
                if (CriteriaItem.ExpressionColumnAST != null)
                {
                    MetadataField = CriteriaItem.ExpressionColumnAST.MetadataField;
                }
            }
        }

        /// <summary>
        /// Walks the group's items in order and recurses into nested groups; within one group the
        /// loop ends at the first source that yields a match.
        /// </summary>
        private void PopulateSourceProperties(DataSourceGroup fromSources)
        {

            foreach (DataSourceBase dataSource in fromSources.Items)
            {
                if (dataSource is DataSourceGroup)
                {
                    PopulateSourceProperties((DataSourceGroup)dataSource);
                }
                else if (dataSource is DataSourceObject)
                {
                    DataSourceObject dataSourceObject = (DataSourceObject)dataSource;
                    // The metadata object can come back null, which is why the de-qualifying below
                    // has a second path.
                    MetadataObject metadataObject = ActiveQueryBuilderHelper.GetMetadataObjectFromDataSourceObject(dataSourceObject, MetadataContainer, CaseSensitive);
                    System.Collections.Generic.IEnumerable<MetadataField> metadataFields = ActiveQueryBuilderHelper.GetMetadataFieldsFromDataSourceObject(dataSourceObject);
                    string FieldName = null;

                    if (metadataObject != null)
                    {
                        FieldName = ActiveQueryBuilderHelper.DeQualifyFieldName(this.CriteriaItem.ExpressionString,
                                                                                           metadataObject,
                                                                                           this.CaseSensitive);
                    }
                    else
                    {
                        // With no metadata object, the prefix is stripped using the source's
                        // qualified name as text.
                        FieldName = ActiveQueryBuilderHelper.DeQualifyFieldName(this.CriteriaItem.ExpressionString,
                                                                                           dataSourceObject.DatabaseObject.QualifiedName,
                                                                                           this.CaseSensitive);
                    }

                    // Field lookup tries three ways in turn: the full expression string as a name,
                    // then the de-qualified name, then a comparison of expression trees.
                    MetadataField hasField = metadataFields.GetItemByName(this.CriteriaItem.ExpressionString);

                    if (hasField == null)
                    {
                        hasField = metadataFields.GetItemByName(FieldName);
                    }

                    if (hasField != null)
                    {
                        DataSource = dataSourceObject;
                        MetadataItem = metadataObject;
                        MetadataField = hasField;
                        break;
                    }
                    else
                    {
                        // The break inside this loop only ends the field scan; the MetadataField
                        // check below ends the scan over sources.
                        foreach (MetadataField field in metadataFields)
                        {
                            if (ActiveQueryBuilderHelper.AreNodesEqual(field.ExpressionAST, this.CriteriaItem.Expression, this.CaseSensitive))
                            {
                                DataSource = dataSourceObject;
                                MetadataItem = metadataObject;
                                MetadataField = field;
                                break;
                            }
                        }
                    }

                    // If no field matched but the expression text contains the table's qualified
                    // name and a dot (say "Sales.Orders" inside "Sales.Orders.Total"), the source
                    // and metadata object are still kept, with no field, and the search stops.
                    if (MetadataField != null)
                    {
                        break;
                    }
                    else if (DataSource == null && this.CriteriaItem.ExpressionString.Contains(dataSourceObject.DatabaseObject.QualifiedName + "."))
                    {
                        DataSource = dataSourceObject;
                        MetadataItem = metadataObject;
                        break;
                    }
                }
                else if (dataSource is DataSourceQuery)
                {
                    // Subquery sources follow the same three-step lookup, but names are
                    // de-qualified by alias and MetadataItem is never set.
                    DataSourceQuery dataSourceObject = (DataSourceQuery)dataSource;
                    System.Collections.Generic.IEnumerable<MetadataField> metadataFields = ActiveQueryBuilderHelper.GetMetadataFieldsFromDataSourceObject(dataSourceObject);

                    string FieldName = null;

                    FieldName = ActiveQueryBuilderHelper.DeQualifyFieldName(this.CriteriaItem.ExpressionString, dataSourceObject.Alias, this.CaseSensitive);

                    MetadataField hasField = metadataFields.GetItemByName(this.CriteriaItem.ExpressionString);

                    if (hasField == null)
                    {
                        hasField = metadataFields.GetItemByName(FieldName);
                    }

                    if (hasField != null)
                    {
                        DataSource = dataSourceObject;
                        MetadataField = hasField;
                        break;
                    }
                    else
                    {
                        foreach (MetadataField field in metadataFields)
                        {
                            if (ActiveQueryBuilderHelper.AreNodesEqual(field.ExpressionAST, this.CriteriaItem.Expression, this.CaseSensitive))
                            {
                                DataSource = dataSourceObject;
                                MetadataField = field;
                                break;
                            }
                        }
                    }

                    if (MetadataField != null)
                    {
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Picks a name by precedence: the resolved field's name, then the expression stripped
        /// against the metadata item, then stripped against the source name, then the raw
        /// expression string.
        /// </summary>
        public string GetFieldName()
        {
            string fieldName;

            if (MetadataField != null)
            {
                fieldName = MetadataField.Name;
            }
            else if (MetadataItem != null)
            {
                fieldName = ActiveQueryBuilderHelper.DeQualifyFieldName(CriteriaItem.ExpressionString, MetadataItem, CaseSensitive);
            }
            else if (DataSource != null)
            {
                fieldName = ActiveQueryBuilderHelper.DeQualifyFieldName(CriteriaItem.ExpressionString, DataSource.DataSourceName, CaseSensitive);
            }
            else
            {
                fieldName = CriteriaItem.ExpressionString;
            }

            return fieldName;
        }

        /// <summary>
        /// An alias already on the item always wins; otherwise one is derived, and the result can
        /// still be null or blank.
        /// </summary>
        public string GetAlias(DBModel dbModel)
        {
            string alias = CriteriaItem.AliasString;

            if (string.IsNullOrWhiteSpace(alias))
            {
                // The model lookup needs a model, a field and a metadata item; if any is missing
                // it falls through to the expression tree.
                if (dbModel != null && MetadataField != null && MetadataItem != null)
                {
                    alias = dbModel.GetAlias(MetadataItem.SchemaName(), MetadataItem.ShortName(), MetadataField.Name);
                }
                else if (CriteriaItem.ExpressionColumnAST != null)
                {
                    // The non-qualified name from the expression tree can still carry a prefix, so
                    // it is stripped against whichever source was resolved.
                    alias = CriteriaItem.ExpressionColumnAST.NonQualifiedNameNames;

                    if (MetadataItem != null)
                    {
                        alias = ActiveQueryBuilderHelper.DeQualifyFieldName(alias, MetadataItem, CaseSensitive);
                    }
                    else if (DataSource != null)
                    {
                        alias = ActiveQueryBuilderHelper.DeQualifyFieldName(alias, DataSource.DataSourceName, CaseSensitive);
                    }
                }
            }

            return alias;
        }

        /// <summary>
        /// Replaces the item's condition and marks it selected; group only ever turns grouping on
        /// and never turns it off.
        /// </summary>
        private void ConvertToPrefetchItem(Parameter prefetchParam, bool group)
        {
            // Only Similar mode builds a widened condition; any other mode drops the condition
            // entirely.
            if (prefetchParam.PrefetchMode == PrefetchMode.Similar)
            {
                string conditionString = string.Empty;

                switch (prefetchParam.DataType)
                {
                    case DataType.AlphaNumeric:
                    case DataType.Text:

                        if (prefetchParam.QueryValue is string)
                        {
                            // Keeps only the first character, with single quotes doubled, so
                            // "O'Brien" becomes LIKE 'O%'.
                            conditionString = "LIKE '" + Strings.Left(Conversions.ToString(prefetchParam.QueryValue), 1).Replace("'", "''") + "%'";
                        }
                        else if (prefetchParam.QueryValue is System.DateTime)
                        {
                            // A window of 183 days either side of the value's midnight, written in
                            // the sortable "s" pattern yyyy-MM-ddTHH:mm:ss.
                            conditionString = "BETWEEN '" + Conversions.ToDate(prefetchParam.QueryValue).Date.AddDays(-183).ToString("s") + "' AND '" + Conversions.ToDate(prefetchParam.QueryValue).Date.AddDays(183).ToString("s") + "'";
                        }
                        else if (Versioned.IsNumeric(System.Runtime.CompilerServices.RuntimeHelpers.GetObjectValue(prefetchParam.QueryValue)))
                        {
                            // This uses the order of magnitude of the value. For 250, Log10 is
                            // about 2.4, so the range is BETWEEN 100 AND 1000. A value of zero or
                            // below has no logarithm, so the condition is left as it was.
                            if (Conversions.ToDouble(prefetchParam.QueryValue) > 0.0)
                            conditionString = "BETWEEN " + Conversions.ToString(System.Math.Pow(10, checked((int)System.Math.Floor(System.Math.Log10(Conversions.ToDouble(prefetchParam.QueryValue)))))) + " AND " + Conversions.ToString(System.Math.Pow(10, System.Math.Ceiling(System.Math.Log10(Conversions.ToDouble(prefetchParam.QueryValue)))));
                        }

                        break;

                    // Matches on the first character of the value's text, so 3.75 gives LIKE '3%'
                    // and -2.5 gives LIKE '-%'.
                    case DataType.Decimal:
                        conditionString = "LIKE '" + Strings.Left(Conversions.ToString(prefetchParam.QueryValue), 1).Replace("'", "''") + "%'";
                        break;

                    // Same magnitude range as for numeric text; an exact power of ten such as 100
                    // gives BETWEEN 100 AND 100, since floor and ceiling of Log10 are both 2.
                    case DataType.Whole:
                        if (Conversions.ToDouble(prefetchParam.QueryValue) > 0.0)
                        conditionString = "BETWEEN " + Conversions.ToString(System.Math.Pow(10, checked((int)System.Math.Floor(System.Math.Log10(Conversions.ToDouble(prefetchParam.QueryValue)))))) + " AND " + Conversions.ToString(System.Math.Pow(10, System.Math.Ceiling(System.Math.Log10(Conversions.ToDouble(prefetchParam.QueryValue)))));
                        break;

                    // Both dates and times become a whole-day window around the date part, so any
                    // time of day is dropped.
                    case DataType.Date:
                    case DataType.Time:
                        conditionString = "BETWEEN '" + Conversions.ToDate(prefetchParam.QueryValue).Date.AddDays(-183).ToString("s") + "' AND '" + Conversions.ToDate(prefetchParam.QueryValue).Date.AddDays(183).ToString("s") + "'";
                        break;
                }

                // When no condition was built (a value of zero or below, or a data type with no
                // case here), the existing first condition is left as it was.
                if (!string.IsNullOrWhiteSpace(conditionString))
                {
                    // Only the first condition slot is overwritten; any other slots keep their
                    // contents.
                    CriteriaItem.ConditionStrings[0] = conditionString;
                }
            }
            else
            {
                // Turns off filtering so that every value of the column is returned.
                CriteriaItem.ConditionType = ConditionType.NoCondition;
            }

            CriteriaItem.Select = true;

            if (group)
            {
                CriteriaItem.Grouping = true;
            }
        }

        /// <summary>
        /// Sets the alias only when it is non-blank, then applies the type; Select and Sort are the
        /// only types accepted.
        /// </summary>
        public void SetProperties(string alias, QueryColumnListItemType type, string sort)
        {
            QueryColumnListItem criteriaItem = CriteriaItem;

            if (!string.IsNullOrWhiteSpace(alias))
            {
                criteriaItem.AliasString = alias;
            }

            if (type == QueryColumnListItemType.Select)
            {
                criteriaItem.Select = true;
            }
            else if (type == QueryColumnListItemType.Sort)
            {
                // Only the first letter counts, in either case, so "asc" and "Descending" both
                // work; any other text leaves the sort type unchanged.
                if (!string.IsNullOrWhiteSpace(sort))
                {
                    if (sort.StartsWith("A", System.StringComparison.OrdinalIgnoreCase))
                    {
                        criteriaItem.SortType = ItemSortType.Ascending;
                    }
                    else if (sort.StartsWith("D", System.StringComparison.OrdinalIgnoreCase))
                    {
                        criteriaItem.SortType = ItemSortType.Descending;
                    }
                }
            }
            else
            {
                // Any item type other than Select or Sort throws NotSupportedException, after the
                // alias may already have been set.
                throw new System.NotSupportedException();
            }
        }
    }
}
