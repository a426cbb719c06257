/*
 * Named configuration collection of DBModel nodes, with only a parameterless constructor.
 */
namespace Fenmetia.Insight.Configuration {
	public class DBModelCollection : NamedConfigurationNodeCollection<DBModel> {
		public DBModelCollection() : base() {
		}
	}
}
