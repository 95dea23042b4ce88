using System.Collections.Generic;
using UpdateClient.Services.Helpers;

namespace UpdateClient.Services.Models
{
    public interface IClientSettings
    {
        List<UpdateLocation> UpdateLocations { get; set; }
    }
    /// <summary>
    /// WebApi is the only location type, and its value is 0.
    /// </summary>
    public enum LocationType
    {
        WebApi
    }
}
