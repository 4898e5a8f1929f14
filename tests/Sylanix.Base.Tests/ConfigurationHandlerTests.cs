/*
 * Reads every ConfigurationHandler setting from the test domain's config file, then reads some of
 * them again in new application domains set up with other config files, because the config file
 * belongs to the domain. Code in the new domains runs through DoCallBack, which returns nothing.
 * That code therefore stores its results as one "|"-joined string with SetData, and the test reads
 * the string back with GetData. Each domain is unloaded in finally, so a failed assertion does not
 * leave it loaded.
 */
using System;
using System.IO;
using System.Net;
using Sylanix.Base;
using Xunit;

public class ConfigurationHandlerTests
{
    [Fact]
    public void ReadsTheCallersSectionWithItsDefaults()
    {
        // App.config of this test project, copied as Sylanix.Base.Tests.dll.config: the test domain's config file.
        Assert.Equal("Data Source=archive.db", ConfigurationHandler.GetConnectionString("Archive"));
        // A name with no connection string falls back to the default, the same string that
        // GetConnectionString gives with no name.
        Assert.Equal("Data Source=surveys.db", ConfigurationHandler.GetConnectionString("Unknown"));
        Assert.Equal("Data Source=surveys.db", ConfigurationHandler.GetConnectionString());
        Assert.Equal("Data Source=monitor.db", ConfigurationHandler.GetMonitoringConnectionString());
        Assert.Equal("Monitor", ConfigurationHandler.MonitoringDatabase);
        Assert.True(ConfigurationHandler.ApplicationIsMonitored);
        Assert.Equal("/var/log/survey-errors.txt", ConfigurationHandler.AlternativeErrorFile);
        Assert.Equal("Survey portal", ConfigurationHandler.ApplicationName);
        Assert.Equal(42, ConfigurationHandler.ApplicationId);
        Assert.Equal("dev", ConfigurationHandler.Environment);
        Assert.Equal("C:\\temp", ConfigurationHandler.TemporaryLocation);
        // AlternativeChartingColours is compared as one string, so its comma-separated list comes
        // back unsplit.
        Assert.Equal(new[] { "#003366", "#6699CC", "#336699", "#FF9900", "#CCCCCC", "#111111,#222222" },
            new[] { ConfigurationHandler.CorporateColour, ConfigurationHandler.CorporateSecondaryColour,
                    ConfigurationHandler.MainColour, ConfigurationHandler.HighlightColour,
                    ConfigurationHandler.SubordinateColour, ConfigurationHandler.AlternativeChartingColours });
        Assert.Equal("UA-1234-5", ConfigurationHandler.GoogleAnalyticsId);
        Assert.Equal("G-7890", ConfigurationHandler.GoogleAnalyticsPropertyId);
        Assert.Equal("http://reports.local/ReportServer", ConfigurationHandler.ReportSettings.ReportServerUrl);
        Assert.Equal("/Surveys/Summary", ConfigurationHandler.ReportSettings.ReportPath);

        // NetworkCredentials is typed ICredentials; the cast is needed to reach the user, password
        // and domain, and it fails if the object is not a NetworkCredential.
        NetworkCredential credential = (NetworkCredential)ConfigurationHandler.ReportCredentials.NetworkCredentials;
        Assert.Equal(new[] { "reporter", "s3cret", "SURVEYS" }, new[] { credential.UserName, credential.Password, credential.Domain });
    }

    [Fact]
    public void AnotherApplicationWithoutReportCredentialsGetsNone()
    {
        // A domain whose config file is NoCredentials.config, as a second application would have.
        var setup = new AppDomainSetup
        {
            ApplicationBase = AppDomain.CurrentDomain.BaseDirectory,
            ConfigurationFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NoCredentials.config")
        };
        // The new domain loads assemblies from the test's folder but reads its settings from
        // NoCredentials.config.
        AppDomain application = AppDomain.CreateDomain("NoCredentials", null, setup);
        try
        {
            // ReadSettings runs inside the new domain, so ConfigurationHandler there sees only
            // that domain's config file.
            application.DoCallBack(ReadSettings);
            // The fields are, in order, environment, temporary location, monitored flag,
            // application id, application name and whether ReportCredentials is null; bools join
            // as "True" or "False", so this config yields no report credentials.
            Assert.Equal("production|/srv/survey-tmp|False|7|Panel|True", application.GetData("settings"));
        }
        finally
        {
            AppDomain.Unload(application);
        }
    }

    [Fact]
    public void ADefaultDatabaseWithoutAConnectionStringGivesNone()
    {
        // NoCredentials.config with a default database that names no connection string.
        string file = Path.GetTempFileName();
        // Only the database attribute changes, so every other setting of NoCredentials.config
        // stays as it was.
        File.WriteAllText(file, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NoCredentials.config"))
            .Replace("database=\"Surveys\"", "database=\"Missing\""));
        var setup = new AppDomainSetup { ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, ConfigurationFile = file };
        AppDomain application = AppDomain.CreateDomain("NoDefault", null, setup);
        try
        {
            // The lambda uses no outer variables; its three results are joined with "|" and stored
            // in the domain's "settings" slot.
            application.DoCallBack(() => AppDomain.CurrentDomain.SetData("settings", string.Join("|",
                ConfigurationHandler.GetMonitoringConnectionString(), ConfigurationHandler.GetConnectionString("Unknown"),
                ConfigurationHandler.GetConnectionString() == null)));
            // The monitoring string still resolves; string.Join writes null as an empty string, so
            // the empty middle field means the unknown name gave null or empty, and True means the
            // default gave null.
            Assert.Equal("Data Source=surveys.db||True", application.GetData("settings"));
        }
        finally
        {
            AppDomain.Unload(application);
            // The temp file is deleted only after the domain that read it has been unloaded.
            File.Delete(file);
        }
    }

    /// <summary>
    /// Runs in the other domain through DoCallBack; the last field is True when that domain's
    /// config gives no report credentials.
    /// </summary>
    private static void ReadSettings()
    {
        AppDomain.CurrentDomain.SetData("settings", string.Join("|", ConfigurationHandler.Environment,
            ConfigurationHandler.TemporaryLocation, ConfigurationHandler.ApplicationIsMonitored,
            ConfigurationHandler.ApplicationId, ConfigurationHandler.ApplicationName,
            ConfigurationHandler.ReportCredentials == null));
    }
}
