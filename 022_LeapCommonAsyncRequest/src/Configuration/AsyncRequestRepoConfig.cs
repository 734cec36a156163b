/*
 * Holds the settings for the DynamoDB async request table: table name, AWS region, credentials or
 * role-based access, and the age limit for timeouts.
 */
namespace Leap.Common.AsyncRequest.Configuration
{
    public class AsyncRequestRepoConfig
    {
        public string TableName { get; set; }

        public string AccessKey { get; set; }
        public string SecretKey { get; set; }
        public bool UseRoleBasedSecurity { get; set; }
        public string Env { get; set; }
        public string AWSRegion { get; set; }
        public int TimeoutInSeconds { get; set; }
    }
}
