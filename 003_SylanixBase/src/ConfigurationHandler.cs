/*
 * Reads application settings from the custom sylanixSettings configuration section and exposes
 * them as static properties and connection-string lookups. Every member calls
 * ConfigurationManager.GetSection again and casts the result to SylanixConfigSection, so nothing
 * is cached here and no call order is needed. SylanixConfigSection maps the section's attributes.
 * Its two nested elements, SylanixMonitoringSettings and SylanixReportSettings, hold the
 * monitoring and reporting values. Connection strings are looked up by name in the standard
 * connectionStrings section, and when a name is not found they fall back to the entry named by the
 * section's database attribute.
 */
using System.Configuration;

namespace Sylanix.Base
{
    public static class ConfigurationHandler
    {
        /// <summary>
        /// Name of the section in the configuration file. If no section has this name, GetSection
        /// returns null, and every member below then throws a NullReferenceException when it reads
        /// from the cast result.
        /// </summary>
        private const string sectionname = "sylanixSettings";
        /// <summary>
        /// Returns the monitoring connection string
        /// </summary>
        /// <returns></returns>
        public static string GetMonitoringConnectionString()
        {
            var config =
                (SylanixConfigSection)ConfigurationManager.GetSection(sectionname);
            // The monitoring database setting is used as a connection-string name. If no entry has
            // that name, the overload below falls back to the default database's connection
            // string.
            return GetConnectionString(config.MonitoringSettings.MonitoringDatabase);
        }
        /// <summary>
        /// Gets the connection string defined in the config file
        /// </summary>
        /// <returns></returns>
        public static string GetConnectionString()
        {
            var config =
                (SylanixConfigSection)ConfigurationManager.GetSection(sectionname);
            // The database attribute holds the name of a connectionStrings entry, not a connection
            // string itself. When no entry matches, the null-conditional operator returns null
            // instead of throwing.
            return ConfigurationManager.ConnectionStrings[config.Database]?.ConnectionString;
        }
        /// <summary>
        /// Gets the connection string for a database name defined in the consuming parent core settings file.
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        public static string GetConnectionString(string name)
        {
            // Looks the name up in connectionStrings. For example, if an entry named "Reports"
            // exists, its string is returned. If it does not exist, the call falls through to the
            // default lookup, which may itself return null.
            if (ConfigurationManager.ConnectionStrings[name] != null)
            {
                return ConfigurationManager.ConnectionStrings[name].ConnectionString;
            }
            return GetConnectionString();
        }
        
        /// <summary>
        /// Gets whether the consuming application acts as a monitored application or not.
        /// </summary>
        /// <returns></returns>
        public static bool ApplicationIsMonitored
        {
            get
            {
                var config =
                          (SylanixConfigSection)ConfigurationManager.GetSection(sectionname);
                // This is true when the monitoring element leaves out isMonitored, because that is
                // the attribute's default.
                return config.MonitoringSettings.IsMonitored;
            }
        }
        /// <summary>
        /// Gets the environment of the application.
        /// </summary>
        public static string Environment
        {
            get
            {
                var config =
                        (SylanixConfigSection)ConfigurationManager.GetSection(sectionname);
                // When the environment attribute is absent, the section supplies its default of
                // "dev".
                return config.Environment;
            }
        }
        
        /// <summary>
        /// Gets the application name
        /// </summary>
        public static string ApplicationName
        {
            get
            {
                var config =
                      (SylanixConfigSection)ConfigurationManager.GetSection(sectionname);
                return config.ApplicationName;
            }
        }

        /// <summary>
        /// Gets the CorporateColour from the config file
        /// </summary>
        public static string CorporateColour
        {
            get
            {
                var config =
                       (SylanixConfigSection)ConfigurationManager.GetSection(sectionname);
                return config.CorporateColour;
            }
        }
        /// <summary>
        /// Gets the CorporateSecondaryColour from the config file
        /// </summary>
        public static string CorporateSecondaryColour
        {
            get
            {
                var config =
                        (SylanixConfigSection)ConfigurationManager.GetSection(sectionname);
                return config.CorporateSecondaryColour;
            }
        }

        /// <summary>
        /// Gets the MainColour from the config file
        /// </summary>
        public static string MainColour
        {
            get
            {
                var config =
                        (SylanixConfigSection)ConfigurationManager.GetSection(sectionname);
                return config.MainColour;
            }
        }
        /// <summary>
        /// Gets the HighlightColour from the config file
        /// </summary>
        public static string HighlightColour
        {
            get
            {
                var config =
                      (SylanixConfigSection)ConfigurationManager.GetSection(sectionname);
                return config.HighlightColour;
            }
        }
        /// <summary>
        /// Gets the SubordinateColour from the config file
        /// </summary>
        public static string SubordinateColour
        {
            get
            {
                var config =
                       (SylanixConfigSection)ConfigurationManager.GetSection(sectionname);
                return config.SubordinateColour;
            }
        }
        /// <summary>
        /// Gets the Alternative charting colours from the config file
        /// </summary>
        public static string AlternativeChartingColours
        {
            get
            {
                var config =
                       (SylanixConfigSection)ConfigurationManager.GetSection(sectionname);
                return config.AlternativeChartingColours;
            }
        }

        /// <summary>
        /// Gets the configured application Id
        /// </summary>
        public static int ApplicationId
        {
            get
            {
                var config =
                       (SylanixConfigSection)ConfigurationManager.GetSection(sectionname);
                // The value is read as a nullable int. When it is not an int it comes back as null
                // and 0 is returned, so callers cannot tell a configured 0 from a missing or
                // unreadable value.
                if (!config.ApplicationId.HasValue)
                {
                    return 0;
                }
                return config.ApplicationId.Value;
            }
        }

        /// <summary>
        /// Gets the name of the monitoring database
        /// </summary>
        public static string MonitoringDatabase
        {
            get
            {
                var config =
                        (SylanixConfigSection)ConfigurationManager.GetSection(sectionname);
                // Returns the raw name held in the monitoring element, not a resolved connection
                // string. GetMonitoringConnectionString does the resolution.
                return config.MonitoringSettings.MonitoringDatabase;
            }
        }

        /// <summary>
        /// Gets the location of the alternative error file
        /// </summary>
        public static string AlternativeErrorFile
        {
            get
            {
                var config =
                        (SylanixConfigSection)ConfigurationManager.GetSection(sectionname);
                return config.MonitoringSettings.AlternativeErrorFile;
            }
        }
        /// <summary>
        /// Gets the Temporary File Location
        /// </summary>
        public static string TemporaryLocation
        {
            get
            {
                var config =
                        (SylanixConfigSection)ConfigurationManager.GetSection(sectionname);
                // Falls back to the section's default path when temporaryLocation is not set.
                return config.TemporaryLocation;
            }
        }
        /// <summary>
        /// Gets the Google Analytics Id
        /// </summary>
        public static string GoogleAnalyticsId
        {
            get
            {
                var config =
                        (SylanixConfigSection)ConfigurationManager.GetSection(sectionname);
                // Returned as stored, with no format check made here.
                return config.GoogleAnalyticsId;
            }
        }
        /// <summary>
        /// Gets the Google Analytics Property Id
        /// </summary>
        public static string GoogleAnalyticsPropertyId
        {
            get
            {
                var config =
                        (SylanixConfigSection)ConfigurationManager.GetSection(sectionname);
                return config.GoogleAnalyticsPropertyId;
            }
        }
        /// <summary>
        /// Gets the Report Settings
        /// </summary>
        public static SylanixReportSettings ReportSettings
        {
            get {
                var config =
                        (SylanixConfigSection)ConfigurationManager.GetSection(sectionname);
                // Returns the element object itself, so callers read the report server, path and
                // credential settings from it directly.
                return config.ReportSettings;
            
            }
        }

        /// <summary>
        /// Gets the report credentials
        /// </summary>
        public static ReportingServices.ReportViewerCredentialsNT ReportCredentials
        {
            get {
                var settings = ReportSettings;
                // The local copy and this condition each read the section again. Credentials are
                // built only when useReportCredentials is true, which is also its default.
                if (ReportSettings.UseReportCredentials)
                {
                    // Login, password and domain from the report element are passed in this order
                    // to the credentials type.
                    return new ReportingServices.ReportViewerCredentialsNT(
                        settings.ReportLogin,
                        settings.ReportPassword,
                        settings.ReportDomain);
                }
                
                    // Null tells callers that no explicit report credentials are configured.
                    return null;
                
            
            }
        }
    }
    /// <summary>
    /// Maps the attributes of the sylanixSettings element. Each property reads its stored value by
    /// attribute name through the base indexer, and the ConfigurationProperty attributes tell the
    /// configuration system which values are required and which defaults apply.
    /// </summary>
    public class SylanixConfigSection : ConfigurationSection
    {
        [ConfigurationProperty("database", IsRequired = true)]
        public string Database
        {
            // Name of a connectionStrings entry, resolved by
            // ConfigurationHandler.GetConnectionString.
            get { return this["database"] as string; }
        }

        [ConfigurationProperty("applicationName", IsRequired = true)]
        public string ApplicationName
        {
            get { return this["applicationName"] as string; }
        }

        [ConfigurationProperty("applicationId", IsRequired = true)]
        public int? ApplicationId
        {
            // Read with as int? so that a value of another type gives null instead of throwing.
            // ConfigurationHandler.ApplicationId turns that null into 0.
            get { return this["applicationId"] as int?; }
        }

        [ConfigurationProperty("corporateColour", IsRequired = false)]
        public string CorporateColour
        {
            get { return this["corporateColour"] as string; }
        }

        [ConfigurationProperty("corporateSecondaryColour", IsRequired = false)]
        public string CorporateSecondaryColour
        {
            get { return this["corporateSecondaryColour"] as string; }
        }

        [ConfigurationProperty("mainColour", IsRequired = false)]
        public string MainColour
        {
            get { return this["mainColour"] as string; }
        }

        [ConfigurationProperty("highlightColour", IsRequired = false)]
        public string HighlightColour
        {
            get { return this["highlightColour"] as string; }
        }

        [ConfigurationProperty("subordinateColour", IsRequired = false)]
        public string SubordinateColour
        {
            get { return this["subordinateColour"] as string; }
        }

        [ConfigurationProperty("alternativeChartingColours", IsRequired = false)]
        public string AlternativeChartingColours
        {
            // Kept as one unparsed string, and no splitting into separate colours happens here.
            get { return this["alternativeChartingColours"] as string; }
        }


        [ConfigurationProperty("environment", DefaultValue = "dev", IsRequired = false)]
        public string Environment
        {
            get { return this["environment"] as string; }
        }


        [ConfigurationProperty("temporaryLocation", DefaultValue = "C:\\temp", IsRequired = false)]
        public string TemporaryLocation
        {
            get { return this["temporaryLocation"] as string; }
        }

        /// <summary>
        /// A nested element rather than an attribute. Its own attributes are defined by
        /// SylanixMonitoringSettings.
        /// </summary>
        [ConfigurationProperty("monitoringsettings")]
        public SylanixMonitoringSettings MonitoringSettings
        {
            get { return this["monitoringsettings"] as SylanixMonitoringSettings; }
        }

        /// <summary>
        /// Optional element, read through ConfigurationHandler.ReportSettings and
        /// ConfigurationHandler.ReportCredentials.
        /// </summary>
        [ConfigurationProperty("reportsettings", IsRequired = false)]
        public SylanixReportSettings ReportSettings
        {
            get { return this["reportsettings"] as SylanixReportSettings; }
        }

        [ConfigurationProperty("googleAnalyticsId", IsRequired = false)]
        public string GoogleAnalyticsId
        {
            get { return this["googleAnalyticsId"] as string; }
        }

        [ConfigurationProperty("googleAnalyticsPropertyId", IsRequired = false)]
        public string GoogleAnalyticsPropertyId
        {
            get { return this["googleAnalyticsPropertyId"] as string; }
        }
    }
    /// <summary>
    /// Maps the monitoringsettings child element. MonitoringDatabase is a connection-string name
    /// that ConfigurationHandler resolves, not a connection string.
    /// </summary>
    public class SylanixMonitoringSettings : ConfigurationElement
    {
        [ConfigurationProperty("monitoringDatabase", IsRequired = true)]
        public string MonitoringDatabase
        {
            get { return this["monitoringDatabase"] as string; }
        }

        [ConfigurationProperty("isMonitored", DefaultValue = true, IsRequired = false)]
        public bool IsMonitored
        {
            // Uses a cast rather than as because bool is a value type. The property's default
            // supplies a value when the attribute is absent.
            get { return (bool)this["isMonitored"]; }
        }

        [ConfigurationProperty("alternativeErrorFile", IsRequired = false)]
        public string AlternativeErrorFile
        {
            get { return this["alternativeErrorFile"] as string; }
        }
    }

    /// <summary>
    /// Maps the reportsettings child element, whose values feed
    /// ConfigurationHandler.ReportCredentials.
    /// </summary>
    public class SylanixReportSettings : ConfigurationElement
    {
        [ConfigurationProperty("reportServerUrl", DefaultValue = "http://reports.example/reporting", IsRequired= true)]
        public string ReportServerUrl
        {
            get { return this["reportServerUrl"] as string; }
        }

        [ConfigurationProperty("reportPath", IsRequired = true)]
        public string ReportPath
        {
            get { return this["reportPath"] as string; }
        }
        /// <summary>
        /// Login, password and domain are each marked required, though they are combined into
        /// credentials only when useReportCredentials is true.
        /// </summary>
        [ConfigurationProperty("reportLogin", IsRequired = true)]
        public string ReportLogin
        {
            get { return this["reportLogin"] as string; }
        }
        [ConfigurationProperty("reportPassword", IsRequired = true)]
        public string ReportPassword
        {
            get { return this["reportPassword"] as string; }
        }
        [ConfigurationProperty("reportDomain", IsRequired = true)]
        public string ReportDomain
        {
            get { return this["reportDomain"] as string; }
        }
        /// <summary>
        /// Decides whether ConfigurationHandler.ReportCredentials builds a credentials object or
        /// returns null.
        /// </summary>
        [ConfigurationProperty("useReportCredentials", DefaultValue=true, IsRequired = true)]
        public bool UseReportCredentials
        {
            get { return (bool)this["useReportCredentials"]; }
        }
    }
}
