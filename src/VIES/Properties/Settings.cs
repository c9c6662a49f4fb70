using System.Configuration;

namespace GARMERIA.Properties
{
    /// <summary>
    /// Application-scoped settings of the VIES part. A host program overrides them in its .config,
    /// in the section applicationSettings/GARMERIA.Properties.Settings.
    /// </summary>
    internal sealed class Settings : ApplicationSettingsBase
    {
        private static readonly Settings defaultInstance = (Settings)Synchronized(new Settings());

        public static Settings Default
        {
            get { return defaultInstance; }
        }

        [ApplicationScopedSetting]
        [SpecialSetting(SpecialSetting.WebServiceUrl)]
        [DefaultSettingValue("http://ec.europa.eu/taxation_customs/vies/services/checkVatService")]
        public string eu_europa_ec_checkVatService
        {
            get { return (string)this["eu_europa_ec_checkVatService"]; }
        }
    }
}
