/*
 * The records of the Firebase Realtime Database as the program reads and writes them. Property
 * names are the database's own keys. A class named System lives in this namespace, so code here
 * writes global::System for the framework.
 */
using System.Collections.Generic;

namespace FireBaseClient
{
    /// <summary>
    /// The names are the profiles stored for each user; the numbers are the profile types the Core
    /// reports at login.
    /// </summary>
    public enum UserProfile
    {
        None = 0,
        Denied = 1,
        estandard = 2,
        edemo = 3,
        Manufacturer = 4,
        Superadmin = 5,
        Administrator = 6,
        Installer = 7,
        Operator = 8,
        Reporter = 9
    }

    public class System
    {
        public string serialNumber { get; set; }
        public string parentUid { get; set; }
        public string parentName { get; set; }
        public string name { get; set; }
        public string uid { get; set; }
        public bool disabled { get; set; }
        public string model { get; set; }
        public List<string> userGroups { get; set; }
        public string coreSoftwareId { get; set; }
        public string coreSoftwareVersion { get; set; }
        public string projectName { get; set; }
        public string country { get; set; }
        public string location { get; set; }
        public string comments { get; set; }
        public string expirationDate { get; set; }
        public bool expired { get; set; }
        public string accountName { get; set; }

        public System()
        {
        }

        public System(string serialNumber, string parentUid, string parentName, string name, string uid, bool disabled, string model, List<string> userGroups, string coreSoftwareId, string coreSoftwareVersion, string projectName, string country, string location, string comments, string expirationDate, bool expired, string accountName)
        {
            this.serialNumber = serialNumber;
            this.parentUid = parentUid;
            this.parentName = parentName;
            this.name = name;
            this.uid = uid;
            this.disabled = disabled;
            this.model = model;
            this.userGroups = userGroups;
            this.coreSoftwareId = coreSoftwareId;
            this.coreSoftwareVersion = coreSoftwareVersion;
            this.projectName = projectName;
            this.country = country;
            this.location = location;
            this.comments = comments;
            this.expirationDate = expirationDate;
            this.expired = expired;
            this.accountName = accountName;
        }
    }

    public class SystemState
    {
        public string lastConnectionDate { get; set; }
    }

    public class User
    {
        public string uid { get; set; }
        public string name { get; set; }
        public string email { get; set; }
        public string parentUid { get; set; }
        public string parentName { get; set; }
        public string profile { get; set; }
    }

    public class Partner
    {
        public string uid { get; set; }
        public string parentUid { get; set; }
        public string name { get; set; }
    }

    /// <summary>
    /// One account a login may act for: the account's partner, the login that acts, and the
    /// account's user.
    /// </summary>
    public class UserAuth
    {
        public string partnerName { get; set; }
        public string partnerUid { get; set; }
        public string userEmail { get; set; }
        public string userName { get; set; }
        public string userProfile { get; set; }
        public string userUid { get; set; }

        public UserAuth(string partnerName, string partnerUid, string userEmail, string userName, string userProfile, string userUid)
        {
            this.partnerName = partnerName;
            this.partnerUid = partnerUid;
            this.userEmail = userEmail;
            this.userName = userName;
            this.userProfile = userProfile;
            this.userUid = userUid;
        }
    }

    /// <summary>
    /// A Core writes its last connection date every period minutes; offset is the grace allowed
    /// on top of that before it counts as offline.
    /// </summary>
    public class HeartBeatConfig
    {
        public int period { get; set; }
        public int offset { get; set; }
    }

    /// <summary>
    /// Backoff values are seconds.
    /// </summary>
    public class GrpcRetryPolicy
    {
        public int maxAttempts { get; set; }
        public double initialBackoff { get; set; }
        public double maxBackoff { get; set; }
        public double backoffMultiplier { get; set; }
    }

    /// <summary>
    /// The answer of the getEndPoint callable function.
    /// </summary>
    public class EndPointResponse
    {
        public EndPointResult result { get; set; } = new EndPointResult();
    }

    public class EndPointResult
    {
        public bool success { get; set; }
        public string url { get; set; }
        public string token { get; set; }
    }
}
