using System;
using System.Configuration;
using System.Xml.Serialization;

namespace Fenmetia.Insight.Configuration
{
    /// <summary>
    /// Contains information about a LocalUserParameter in LocalUserParameterCollection
    /// </summary>
    [Serializable()]
    public class LocalUserParameter
    {
        private string _Path;

        [XmlAttribute]
        public string Path
        {
            get
            {
                return _Path;
            }
            set
            {
                _Path = value;
            }
        }

        private string _ConnectionNo;

        [XmlAttribute]
        public string ConnectionNo
        {
            get
            {
                return _ConnectionNo;
            }
            set
            {
                _ConnectionNo = value;
            }
        }

        private string _Name;

        [XmlAttribute]
        public string Name
        {
            get
            {
                return _Name;
            }
            set
            {
                _Name = value;
            }
        }

        private string _Value;

        [XmlAttribute]
        public string Value
        {
            get
            {
                return _Value;
            }
            set
            {
                _Value = value;
            }
        }

        /// <summary>
        /// Blank Constructor
        /// </summary>
        /// <remarks></remarks>
        public LocalUserParameter()
        {
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="path">The path of the configuration the local parameter is to be used for</param>
        /// <param name="connectionNo">The Connection number the parameter is to be used for</param>
        /// <param name="name">The name of the parameter</param>
        /// <param name="value">The value of the parameter</param>
        /// <remarks></remarks>
        public LocalUserParameter(string path, string connectionNo, string name, string value)
        {

            Path = path;
            ConnectionNo = connectionNo;
            Name = name;
            Value = value;

        }

      
    }
    //end class
}
//end namespace
