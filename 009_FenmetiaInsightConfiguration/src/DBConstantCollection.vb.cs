/*
 * Named collection of database constants; LoadDBConstantValues asks each constant, in collection
 * order, to load its value through the given connection.
 */
namespace Fenmetia.Insight.Configuration
{
    public class DBConstantCollection : NamedConfigurationNodeCollection<DBConstant>
    {
        public DBConstantCollection()
        {
        }

        public DBConstantCollection(INamedConfigurationNode parent)
            : base(parent)
        {
        }

        public void LoadDBConstantValues(Connection connection)
        {
            foreach (var constant in this)
            {
                constant.LoadValueFromDb(connection);
            }
        }
    }
}
