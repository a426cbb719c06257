// Runtime classes of Fenmetia.Insight.Configuration (queries, tables, connections, query items,
// relationships) that the first commit's files use but did not hold.
namespace Fenmetia.Insight.Configuration
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Xml;
    using System.Xml.Serialization;

    public interface IControlDefinition
    {
        string Name { get; }
        XmlElement ControlXml { get; }
    }

    /// <summary>Runtime form of a visualisation's control definition.</summary>
    public class ControlDefinition : IControlDefinition
    {
        private readonly IControlDefinition _definition;

        public ControlDefinition(IControlDefinition definition)
        {
            _definition = definition;
        }

        public string Name
        {
            get { return _definition.Name; }
        }

        public XmlElement ControlXml
        {
            get { return _definition.ControlXml; }
        }
    }

    /// <summary>A user name and password for a connection.</summary>
    [System.Runtime.Serialization.DataContract]
    public class Credentials
    {
        public Credentials() { }

        public Credentials(string userName, string password)
        {
            UserName = userName;
            Password = password;
        }

        [System.Runtime.Serialization.DataMember]
        public string UserName { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string Password { get; set; }
    }

    /// <summary>
    /// A saved user name and password (user settings) of a connection ("Auto" for automation);
    /// the password is kept encrypted.
    /// </summary>
    [Serializable]
    public class UsernamePassword
    {
        public UsernamePassword() { }

        public UsernamePassword(string connectionNo, string username, string password)
        {
            ConnectionNo = connectionNo;
            Username = username;
            Password = password;
        }

        public string ConnectionNo { get; set; }
        public string Username { get; set; }
        public string Password { get; set; }

        public string GetDecryptedPassword()
        {
            return string.IsNullOrEmpty(Password) ? Password : Encryption.DecryptString(Password);
        }
    }
}
