/*
 * Builds and queries one shared, static set of categories that group functions, tables, lists and
 * visualisations. LoadFromConfigurationManager rebuilds the set: it starts from the configured
 * categories, then places each item from the four managers into the category it names. If an item
 * names a category that does not exist yet, a new category is created. If it names none, it goes
 * into a general category for its kind, created the first time one is needed. GetCategory handles
 * each lookup during that pass, and the Get…Categories methods later read the finished set and
 * return sorted, filtered lists for each kind of menu.
 */
using System.Collections.Generic;
using System.Linq;

namespace Fenmetia.Insight.Configuration {
	/// <summary>
	/// Provides a mechanism to manage programme categories.
	/// </summary>
	public sealed class CategoryManager {

		/// <summary>
		/// Every member is static, so this private constructor prevents anyone from creating an
		/// instance.
		/// </summary>
		private CategoryManager() { }

		/// <summary>
		/// Each general field holds a category for items with no CategoryName. A field stays null
		/// until the first such item of its kind is loaded.
		/// </summary>
		private static Category GeneralFunctions;
		private static Category GeneralTables;
		private static Category GeneralLists;
		private static Category GeneralVisualisations;
		private static NamedConfigurationNodeCollection<Category> _Categories;

		/// <summary>
		/// Initialises the <see cref="CategoryManager"/> class.
		/// </summary>
		static CategoryManager() {
			// Runs before any static member is used, so Categories is never null when
			// LoadFromConfigurationManager calls Clear on it.
			Categories = new NamedConfigurationNodeCollection<Category>();
		}

		/// <summary>
		/// Gets or sets the categories.
		/// </summary>
		/// <value>The categories.</value>
		public static NamedConfigurationNodeCollection<Category> Categories {
			get {
				return _Categories;
			}
			set {
				_Categories = value;
			}
		}

		/// <summary>
		/// Loads configuration from the configuration manager.
		/// </summary>
		/// <param name="appName">Name of the app.</param>
		public static void LoadFromConfigurationManager( string appName ) {
			// Clearing the general fields matters as well. Without it, GetCategory would return
			// categories left over from an earlier load, and those are no longer in Categories.
			Categories.Clear();
			GeneralFunctions = null;
			GeneralLists = null;
			GeneralTables = null;
			GeneralVisualisations = null;

			// Configured categories are added before any items. This lets an item whose name
			// matches a configured category join it instead of creating a new one.
			Categories.AddRange( ConfigurationManager.Instance.CategoryInfos, true );

			foreach( var function in FunctionManager.Functions ) {
				// Suppose functions A and B both name a category "X" that is not configured. A
				// finds no category and creates "X". B then finds "X" through GetCategory and is
				// added to it, unless a function with the same name is already there.
				if( GetCategory( function ) != null ) {
					if( Categories[GetCategory( function ).Name].Functions[function.Name] == null ) Categories[GetCategory( function ).Name].Functions.Add( function, true );
				} else {
					if( !string.IsNullOrEmpty( function.CategoryName ) ) {
						var category = new Category( new CategoryInfo( function.CategoryName ) );
						category.Functions.Add( function, true );
						Categories.Add( category, true );
					} else {
						if( GeneralFunctions == null ) {
							// With appName "Sales", this produces "Sales Functions". The other
							// kinds use names such as "General Sales Tables".
							GeneralFunctions = new Category( new CategoryInfo( string.Format( "{0} Functions", appName ) ) );
							Categories.Add( GeneralFunctions, true );
						}
						GeneralFunctions.Functions.Add( function, true );
					}
				}
			}

			foreach( var table in TableManager.Tables ) {
				if( GetCategory( table ) != null ) {
					if( Categories[GetCategory( table ).Name].Tables[table.Name] == null ) Categories[GetCategory( table ).Name].Tables.Add( table, true );
				} else {
					if( !string.IsNullOrEmpty( table.CategoryName ) ) {
						var category = new Category( new CategoryInfo( table.CategoryName ) );
						category.Tables.Add( table, true );
						Categories.Add( category, true );
					} else {
						if( GeneralTables == null ) {
							GeneralTables = new Category( new CategoryInfo( string.Format( "General {0} Tables", appName ) ) );
							Categories.Add( GeneralTables, true );
						}
						GeneralTables.Tables.Add( table, true );
					}
				}
			}

			foreach( var list in ListManager.Lists ) {
				// Unlike the other three loops, this one calls GetCategory once and reuses the
				// result.
				var category = GetCategory( list );
				if( category != null ) {
					if( category.Lists[list.Name] == null ) category.Lists.Add( list, true );
				} else {
					if( !string.IsNullOrEmpty( list.CategoryName ) ) {
						var newCategory = new Category( new CategoryInfo( list.CategoryName ) );
						newCategory.Lists.Add( list, true );
						Categories.Add( newCategory, true );
					} else {
						if( GeneralLists == null ) {
							GeneralLists = new Category( new CategoryInfo( string.Format( "General {0} Lists", appName ) ) );
							Categories.Add( GeneralLists, true );
						}
						GeneralLists.Lists.Add( list, true );
					}
				}
			}

			foreach( var visualisation in VisualisationManager.Visualisations ) {
				// GetCategory has no branch for visualisations, so an uncategorised visualisation
				// always reaches the else branch. The null check on GeneralVisualisations keeps a
				// single general category for them.
				if( GetCategory( visualisation ) != null ) {
					if( Categories[GetCategory( visualisation ).Name].Visualisations[visualisation.Name] == null )
						Categories[GetCategory( visualisation ).Name].Visualisations.Add( visualisation, true );
				} else {
					if( !string.IsNullOrEmpty( visualisation.CategoryName ) ) {
						var category = new Category( new CategoryInfo( visualisation.CategoryName ) );
						category.Visualisations.Add( visualisation, true );
						Categories.Add( category, true );
					} else {
						if( GeneralVisualisations == null ) {
							GeneralVisualisations = new Category( new CategoryInfo( string.Format( "General {0} Visualisations", appName ) ) );
							Categories.Add( GeneralVisualisations, true );
						}
						GeneralVisualisations.Visualisations.Add( visualisation, true );
					}
				}
			}
		}

		/// <summary>
		/// Gets the category that contains the provided object.
		/// </summary>
		/// <param name="xdifObject">The object.</param>
		/// <returns>Category.</returns>
		public static Category GetCategory( IXDIFObjectBase xdifObject ) {

			// A non-empty CategoryName takes priority over the type checks. The type checks run in
			// a fixed order, so an object that is both an ITable and an IList maps to
			// GeneralTables.
			if( !string.IsNullOrEmpty( xdifObject.CategoryName ) ) return Categories[xdifObject.CategoryName];
			if( xdifObject is ITable ) return GeneralTables;
			if( xdifObject is IList ) return GeneralLists;
			if( xdifObject is IFunction ) return GeneralFunctions;

			return null;
		}

		/// <summary>
		/// Gets a list of categories containing functions.
		/// </summary>
		/// <returns>IList&lt;Category&gt;.</returns>
		public static IList<Category> GetFunctionCategories() {
			// Hidden categories and those without functions are skipped. The rest are ordered by
			// CategoryOrder, with Description breaking ties.
			return Categories.Where( item => item.IsVisible && item.Functions.Any() ).OrderBy( item => item.CategoryOrder ).ThenBy( item => item.Description ).Select( item => item ).ToList();
		}

		/// <summary>
		/// Gets a list of categories containing lists.
		/// </summary>
		/// <returns>IList&lt;Category&gt;.</returns>
		public static IList<Category> GetListCategories( ListMenuType visibleListMenu ) {
			// A category qualifies if its menus include the requested flag, include List, or are
			// NotSet.
			return Categories.Where( item => item.Lists.Any() && item.IsVisible && ( item.VisibleListMenus.HasFlag( visibleListMenu ) || item.VisibleListMenus == ListMenuType.NotSet || item.VisibleListMenus.HasFlag( ListMenuType.List ) ) ).OrderBy( item => item.CategoryOrder ).ThenBy( item => item.Description ).Select( item => item ).ToList();
		}

		/// <summary>
		/// Gets a list of categories containing lists.
		/// </summary>
		/// <returns>IList&lt;Category&gt;.</returns>
		public static IList<Category> GetPivotTableCategories( ListMenuType visibleListMenu ) {
			// Works the same as GetListCategories, but without the List fallback, so only the
			// requested flag or NotSet qualifies.
			return Categories.Where( item => item.Lists.Any() && item.IsVisible && ( item.VisibleListMenus.HasFlag( visibleListMenu ) || item.VisibleListMenus == ListMenuType.NotSet ) ).OrderBy( item => item.CategoryOrder ).ThenBy( item => item.Description ).Select( item => item ).ToList();
		}

		/// <summary>
		/// Gets a list of categories containing tables.
		/// </summary>
		/// <returns>IList&lt;Category&gt;.</returns>
		public static IList<Category> GetTableCategories() {
			// A category qualifies if it has tables and its menus include Table or are NotSet.
			return Categories.Where( item => item.Tables.Any() && item.IsVisible && ( item.VisibleListMenus.HasFlag( ListMenuType.Table ) || item.VisibleListMenus == ListMenuType.NotSet ) ).OrderBy( item => item.CategoryOrder ).ThenBy( item => item.Description ).Select( item => item ).ToList();
		}

		/// <summary>
		/// Gets a list of categories containing visualisations.
		/// </summary>
		/// <returns>IList&lt;Category&gt;.</returns>
		public static IList<Category> GetVisualisationCategories() {
			return Categories.Where( item => item.Visualisations.Any() && item.IsVisible ).OrderBy( item => item.CategoryOrder ).ThenBy( item => item.Description ).Select( item => item ).ToList();
		}

	}
}
