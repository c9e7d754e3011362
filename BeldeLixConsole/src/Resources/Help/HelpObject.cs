/*
 * Opens a compiled help file through the Windows Forms help system. The constructor takes a full
 * path and splits it into directory and file name. Each show method joins them again with
 * Config.PLATFORMSEP and passes the result to Help.ShowHelp. That help view is opened either at
 * its default page or at a named topic.
 */
#region Includes

using System;
using System.IO;
using System.Windows.Forms;
using System.Reflection;

using log4net;

using BeldeLix.Console.Resources.Configuration;

#endregion

namespace BeldeLix.Console.Resources.Help
{
    public class HelpObject
    {

        #region Constants

        /// <summary>
        /// Log object for this class
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public const string CST_HELP_DEFAULT_FILE = "ADX_Help_Install.chm";

        #endregion

        #region Attributes

        /// <summary>
        /// Configuration ref
        /// </summary>
        private Config                  _cfgConfig;

        /// <summary>
        /// Url to the help file
        /// </summary>
        private string                  _strBaseUrl;    // "/<FRAMEWORK BASE PATH>/Help"

        /// <summary>
        /// Help file
        /// </summary>
        private string                  _strHelpFile;   // "ADX_Help_Install.chm"

        #endregion

        #region Constructors

        /// <summary>
        /// Throws ArgumentNullException when either argument is null. FileInfo splits the path
        /// without requiring the file to exist, so a missing file only shows up when help is
        /// launched.
        /// </summary>
        public HelpObject( string pstrUrl, Config pConfig )
        {
            if( log.IsInfoEnabled )
            {
                log.Info( MethodBase.GetCurrentMethod().Name );
            }

            if( log.IsDebugEnabled )
            {
                log.Debug( string.Concat( "[pstrUrl=\"", pstrUrl, "\",Config=\"", pConfig.CONFIGNAME, "\"]" ) );
            }

            if( pstrUrl == null )   { throw new ArgumentNullException("url"); }
            if( pConfig == null )   { throw new ArgumentNullException("config"); }

            FileInfo    fiHelp      = new FileInfo( pstrUrl );

            // For "C:\App\Help\guide.chm", DirectoryName is "C:\App\Help" and Name is "guide.chm".
            _strBaseUrl             = fiHelp.DirectoryName;
            _strHelpFile            = fiHelp.Name;
            _cfgConfig              = pConfig;
        }

        #endregion

        #region Methods

        public void ShowHelpIndex( Control pcontrol )
        {
            if( log.IsInfoEnabled )
            {
                log.Info( MethodBase.GetCurrentMethod().Name );
            }

            if( log.IsDebugEnabled )
            {
                log.Debug( string.Concat( "[pcontrol=\"", pcontrol, "\"]" ) );
            }

            // Rebuilds the full path from the stored directory and name. If PLATFORMSEP is a
            // backslash, the example above becomes "C:\App\Help\guide.chm" again.
            string  strUrlAndFile   = this._strBaseUrl + Config.PLATFORMSEP + this._strHelpFile;

            if( log.IsDebugEnabled )
            {
                log.DebugFormat( "Launching Help system at URL {0}", strUrlAndFile );
            }

            // pcontrol is the parent of the help window. No navigator is given, so the file opens
            // at its default view.
            System.Windows.Forms.Help.ShowHelp( pcontrol, strUrlAndFile );
        }

        public void ShowHelpTopic( Control pcontrol, string pstrTopic )
        {
            if( log.IsInfoEnabled )
            {
                log.Info( MethodBase.GetCurrentMethod().Name );
            }

            if( log.IsDebugEnabled )
            {
                log.Debug( string.Concat( "[pcontrol=\"", pcontrol, "\",pstrTopic=\"", pstrTopic, "\"]" ) );
            }

            string  strUrlAndFile   = this._strBaseUrl + Config.PLATFORMSEP + this._strHelpFile;

            if( log.IsDebugEnabled )
            {
                log.DebugFormat( "Launching Help system at URL {0} for topic {1}", strUrlAndFile, pstrTopic );
            }

            // HelpNavigator.Topic treats pstrTopic as a page inside the compiled help file, so the
            // same path opens at that topic instead of the default view.
            System.Windows.Forms.Help.ShowHelp( pcontrol, strUrlAndFile, HelpNavigator.Topic, pstrTopic );
        }

        #endregion
    }
}
