/*
 * A data object describing a deployed environment: its identity and type, where it was deployed,
 * its ini file and its roles. It can be serialized to JSON, and Type is written as a string
 * through VersionedBlobTypeConverter. Name, Id and Metadata start non-empty, while Version, the
 * path properties and Roles stay null until they are set. TeklaEnvDeploymentHelper sets
 * DeploymentPath and EnvIniFilePath after an install, and ReadRoles fills Roles.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;
using Tekla.Environment.Api.Client;

namespace DotNetKit.Env
{
    [System.Serializable]
    [System.Runtime.InteropServices.ComVisible(true)]
    public class TeklaDeployedEnvironment
    {
        /// <summary>
        /// The parameterless constructor is the one System.Text.Json uses when deserializing.
        /// </summary>
        [JsonConstructor]
        public TeklaDeployedEnvironment()
        {

        }
        public TeklaDeployedEnvironment(string name, string id, string version, VersionedBlobType environmentType)
        {
            Name = name;
            Id = id;
            Version = version;
            Type = environmentType;
        }

        public TeklaDeployedEnvironment(string name, string id, string version, VersionedBlobType environmentType, Dictionary<string, string> metatada)
        {
            Name = name;
            Id = id;
            Version = version;
            Type = environmentType;
            Metadata = metatada;
        }

        public string Name { get; set; } = string.Empty;
        public string Id { get; set; } = string.Empty;

        public Dictionary<string, string> Metadata { get; set; } = new Dictionary<string, string>();

        [JsonConverter(typeof(VersionedBlobTypeConverter))]
        public VersionedBlobType Type { get; set; }
        public string Version { get; set; }

        public string DeploymentPath { get; set; }
        public string EnvIniFilePath { get; set; }

        public List<TeklaRole> Roles { get; set; }
    }
    
}
