using System;
using System.Collections.Generic;

namespace BeldeLix.Console.Solution
{
    /// <summary>
    /// Solution module constants
    /// </summary>
    public class SolutionCST
    {
        /// <summary>
        /// Enable / Disable key
        /// </summary>
        public static readonly string CST_MODULE_SOLUTION_ENABLED_KEY = "config.{0}.module.enabled"; // Solution for <client>

        /// <summary>
        /// Oracle dictionary
        /// </summary>
        public static readonly string CST_MODULE_DICTIONARY_ORACLE_KEY = "config.{0}.resources.dictionary.oracle"; // Dictionary Oracle for <client>
        /// <summary>
        /// SqlServer dictionary
        /// </summary>
        public static readonly string CST_MODULE_DICTIONARY_SQLSERVER_KEY = "config.{0}.resources.dictionary.sqlserver"; // Dictionary SqlServer for <client>
        /// <summary>
        /// Technical runtime dictionary
        /// </summary>
        public static readonly string CST_MODULE_DICTIONARY_RUNTIME_MAIN_KEY = "config.{0}.resources.dictionary.main"; // Dictionary Main for <client>
        /// <summary>
        /// Full runtime dictionary
        /// </summary>
        public static readonly string CST_MODULE_DICTIONARY_RUNTIME_FULL_KEY = "config.{0}.resources.dictionary.full"; // Dictionary Full for <client>
        /// <summary>
        /// Unit test runtime dictionary
        /// </summary>
        public static readonly string CST_MODULE_DICTIONARY_RUNTIME_TEST_KEY = "config.{0}.resources.dictionary.test"; // Dictionary Test for <client>

        // ResultPane

        /// <summary>
        /// AdxEnv process solution editor result pane tab
        /// </summary>
        public static readonly string CST_MODULE_RESULTPANE_SOLEDITOR_KEY = "config.{0}.resultpane.solutioneditor"; // true to create and select tab Solution editor
        /// <summary>
        /// AdxEnv file editor result pane tab
        /// </summary>
        public static readonly string CST_MODULE_RESULTPANE_EDITENV_KEY = "config.{0}.resultpane.adxenveditor"; // true to create and select tab AdxEnv.xml
        /// <summary>
        /// Adcrap file editor result pane tab
        /// </summary>
        public static readonly string CST_MODULE_RESULTPANE_EDITADCRAP_KEY = "config.{0}.resultpane.adcrapeditor"; // true to create and select tab Adcrap.xml
        /// <summary>
        /// Local copy process temp directory editor result pane tab
        /// </summary>
        public static readonly string CST_MODULE_RESULTPANE_EDITTMPDIR_KEY = "config.{0}.resultpane.tmpdireditor"; // true to create and select tab Local copy process temp files

        // Configuration
        /// <summary>
        /// Force SQL Server databases configuration
        /// </summary>
        public static readonly string CST_MODULE_DATABASE_FORCECONFIGURE_ENABLED_KEY = "config.{0}.configuration.database.forceenabled"; // ForceConfigure <client> existing SQL server databases
        /// <summary>
        /// Application reuse enabled configuration
        /// </summary>
        public static readonly string CST_MODULE_APPLICATION_REUSE_ENABLED_KEY = "config.{0}.configuration.application.reuseenabled"; // Reuse existing application source directory
        /// <summary>
        /// Force solution import configuration
        /// </summary>
        public static readonly string CST_MODULE_SOLUTION_FORCEIMPORT_ENABLED_KEY = "config.{0}.configuration.solution.forceimport"; // Force solution import
        /// <summary>
        /// Force solution create configuration
        /// </summary>
        public static readonly string CST_MODULE_SOLUTION_FORCECREATE_ENABLED_KEY = "config.{0}.configuration.solution.forcecreate"; // Force solution re-creation


        // Dictionary
        /// <summary>
        /// Modern Dictionary Application Key
        /// </summary>
        public static readonly string CST_MODULE_DICTIONARY_APPLICATION_KEY = "config.{0}.resources.dictionary.application"; // Dictionary Application for <client>

        // Default dictionary
        /// <summary>
        /// Oracle Default Dictionary File
        /// </summary>
        public static readonly string CST_DEFAULT_DICTIONARY_ORACLE_FILE = "oracle_dict.xml";
        /// <summary>
        /// SqlServer Default Dictionary File
        /// </summary>
        public static readonly string CST_DEFAULT_DICTIONARY_SQLSERVER_FILE = "sqlserver_dict.xml";
        /// <summary>
        /// Main Default Dictionary File
        /// </summary>
        public static readonly string CST_DEFAULT_DICTIONARY_RUNTIME_MAIN_FILE = "main_dict.xml";
        /// <summary>
        /// Full Default Dictionary File
        /// </summary>
        public static readonly string CST_DEFAULT_DICTIONARY_RUNTIME_FULL_FILE = "full_dict.xml";
        /// <summary>
        /// Test Default Dictionary File
        /// </summary>
        public static readonly string CST_DEFAULT_DICTIONARY_RUNTIME_TEST_FILE = "main_dict.xml";
        /// <summary>
        /// Application Default Dictionary File
        /// </summary>
        public static readonly string CST_DEFAULT_DICTIONARY_APPLICATION_FILE = "appli_dict.xml";

        // Component manual conf key
        /// <summary>
        /// Manual configuration key in ApplicationEditor
        /// </summary>
        public static readonly string CST_COMPONENT_DATABASE_MANUALCONF_KEY = "component.database.manualconf";


        // Icons of the main panel's menu and toolbar
        public static readonly string CST_ICO_SAVE = "save16.ico";
        public static readonly string CST_ICO_DATABASE = "database16.ico";
        public static readonly string CST_ICO_APPLICATION = "application16.ico";
        public static readonly string CST_ICO_HTTP = "http16.ico";
        public static readonly string CST_ICO_UNCONFIGURE = "unconfigure16.ico";
        public static readonly string CST_ICO_HELP = "help16.ico";
        public static readonly string CST_ICO_REFRESH = "refresh16.ico";

    }
}
