using System;

namespace EVVETIA.GEN.Server.Tools
{
    using System;
    using System.Configuration;
    using System.Web.Configuration;
    using System.Security.Cryptography;

    public static class Security
    {
        /// <summary>
        /// Protects or unprotects the 'connectionStrings' section of the configuration file.
        /// </summary>
        /// <param name="pathName">Path to the config file ex: web.config. Leave blank unless Web site.</param>
        /// <param name="protect">If true, encrypts the ConnectionStrings configuration section; otherwise, decrypts it.</param>
        /// <param name="web">True if the caller is a Web application; otherwise, false (Winforms).</param>
        public static void ToggleConnectionStringProtection(string pathName, bool protect, bool web)
        {
            try
            {
                ToggleConfigurationSectionProtection(pathName, "connectionStrings", protect, web);
            }
            catch (Exception err)
            {
                throw err;
            }
        }

        public static void ToggleAppSettingsSectionProtection(string pathName, bool protect, bool web)
        {
            try
            {
                ToggleConfigurationSectionProtection(pathName, "appSettings", protect, web);
            }
            catch (Exception err)
            {
                throw err;
            }
        }

        public static bool IsConfigFileProtected(string pathName, bool web)
        {
            Configuration oConfig = null;
            ConfigurationSection oConnSection = null;
            ConfigurationSection oAppSettingsSection = null;

            try
            {
                oConfig = OpenConfigFile(pathName, web);
                if (oConfig != null)
                {
                    oConnSection = oConfig.GetSection("connectionStrings");
                    oAppSettingsSection = oConfig.GetSection("appSettings");

                    if (oConnSection != null && oAppSettingsSection != null)
                        return oConnSection.SectionInformation.IsProtected || oAppSettingsSection.SectionInformation.IsProtected;
                    else
                        return false;
                }
                else
                {
                    Exception err = new Exception("Cannot find Configuration file: " + pathName);
                    throw err;
                }
            }
            catch (Exception err)
            {
                throw err;
            }
        }

        #region Configuration section encryption
        /// <summary>
        /// Protects or unprotects the given section of the configuration file.
        /// </summary>
        /// <param name="pathName">Path to the config file ex: Web Site. Leave blank unless Web site is created with FTP or in custom location.</param>
        /// <param name="configSection">Configuration section to encrypt</param>
        /// <param name="protect">If true, encrypts the configuration section; otherwise, decrypts it.</param>
        /// <param name="web">True if the caller is an ASP.Net application; otherwise, false if a Winforms app.</param>
        private static void ToggleConfigurationSectionProtection(string pathName, string configSection, bool protect, bool web)
        {
            Configuration oConfig = null;
            ConfigurationSection oSection = null;

            try
            {
                oConfig = OpenConfigFile(pathName, web);
                if (oConfig != null)
                {
                    bool success = false;

                    oSection = oConfig.GetSection(configSection);

                    success = ToggleSectionProtection(oSection, protect);

                    // save the section

                    if (success)
                    {
                        oSection.SectionInformation.ForceSave = true;
                        oConfig.Save();
                    }
                }
                else
                {
                    Exception err = new Exception("Cannot find configuration file: " + pathName);
                    throw err;
                }
            }
            catch (Exception err)
            {
                throw err;
            }
        }

        private static Configuration OpenConfigFile(string pathName, bool web)
        {
            Configuration oConfig = null;

            try
            {
                // open the configuration

                // if the caller is a Web application then we open the Web
                // configuration; otherwise, we open the App configuration

                if (!web)
                {
                    if (string.IsNullOrEmpty(pathName))
                        pathName = System.Windows.Forms.Application.ExecutablePath;

                    oConfig = ConfigurationManager.OpenExeConfiguration(pathName);
                }
                else
                {
                    if (string.IsNullOrEmpty(pathName))
                        oConfig = WebConfigurationManager.OpenWebConfiguration("~");
                    else
                        oConfig = WebConfigurationManager.OpenWebConfiguration(pathName);
                }
            }
            catch (Exception err)
            {
                throw err;
            }

            return oConfig;
        }

        /// <summary>
        /// Encrypts or decrypts a ConfigurationSection object
        /// </summary>
        /// <param name="oSection"></param>
        /// <param name="protect"></param>
        /// <returns></returns>
        private static bool ToggleSectionProtection(ConfigurationSection oSection, bool protect)
        {
            string strProviderName = "DataProtectionConfigurationProvider";
            bool success = false;

            try
            {
                if (oSection != null)
                {
                    // is the section locked?
                    if (!oSection.ElementInformation.IsLocked && !oSection.SectionInformation.IsLocked)
                    {
                        // if we are protecting the section..."
                        if (protect)
                        {
                            // only if the section is NOT already protected...
                            if (!oSection.SectionInformation.IsProtected)
                            {
                                success = true;

                                // protect the section with the provider
                                oSection.SectionInformation.ProtectSection(strProviderName);
                            }
                        }
                        else
                        {
                            // unprotecting; only if the section IS protected...
                            if (oSection.SectionInformation.IsProtected)
                            {
                                success = true;

                                // unprotect
                                oSection.SectionInformation.UnprotectSection();
                            }
                        }
                    }
                }
                else
                    return false;
            }
            catch (Exception err)
            {
                throw err;
            }

            return success;
        }
        #endregion
    }
}
