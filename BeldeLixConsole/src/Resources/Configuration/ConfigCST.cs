/*
 * Collects, as static readonly fields, the configuration key names, default values and environment
 * variable names the console reads, with no behavior of its own. Keys containing {0} are templates
 * that callers fill with a module name through string.Format, while the keys without it are
 * global. Default values sit next to the keys they back, and the closing table maps error codes to
 * names by position.
 */
using System;
using System.Drawing;

namespace BeldeLix.Console.Resources.Configuration
{
	/// <summary>
	/// Configuration keys and default values of the console.
	/// </summary>
	public class ConfigCST
	{
		/// <summary>
		/// All members are static, so an instance carries no state; the public constructor is
		/// empty.
		/// </summary>
		public ConfigCST()
		{
		}

		/// <summary>
		/// Fixed identity texts, which are values rather than lookup keys.
		/// </summary>
		public static readonly string CST_COPYRIGHT			= "@Copyright Contoso 1998-2009";
		public static readonly string CST_COMPANY			= "Contoso";
		public static readonly string CST_DESCRIPTION		= "Console de configuration SAFE X3";
		public static readonly string CST_VERSION			= "1.6.0.*";
		public static readonly string CST_PUBLIC_VERSION	= "16s.000";

		/// <summary>
		/// Directory name given without any path separator.
		/// </summary>
		public static readonly string CST_SCILEXER_DIR		= "SCi";

		/// <summary>
		/// These are names of environment variables, not their values: HOMEDRIVE plus HOMEPATH give
		/// the Windows home, APPDATA the roaming application data folder, and HOME the Unix home.
		/// </summary>
		public static readonly string CST_WIN32_HOME		= "HOMEPATH";
		public static readonly string CST_WIN32_DRIVE		= "HOMEDRIVE";
		public static readonly string CST_WIN32_APPDATA		= "APPDATA";
		public static readonly string CST_UNIX_HOME			= "HOME";
		/// <summary>
		/// Configuration key, unlike the environment variable names above; it begins with
		/// CST_CONSTANT_PREFIX like the other constants.* keys.
		/// </summary>
		public static readonly string CST_HOME_KEY			= "constants.home";

		/// <summary>
		/// Keys with {0} are formatted with a module name:
		/// string.Format(CST_MODULE_CONFIG_FILE_KEY, "global") gives "config.global.file". The
		/// filename and file keys each have a .default twin.
		/// </summary>
		public static readonly string CST_CONFIG_KEY							= "config.config";
		public static readonly string CST_MODULE_DEFAULT_CONFIG_FILENAME_KEY	= "config.{0}.filename.default";
		public static readonly string CST_MODULE_DEFAULT_CONFIGFILE_KEY			= "config.{0}.file.default";
		public static readonly string CST_MODULE_CONFIG_FILENAME_KEY			= "config.{0}.filename";
		public static readonly string CST_MODULE_CONFIG_FILE_KEY				= "config.{0}.file";
		/// <summary>
		/// Default values, as opposed to the keys around them.
		/// </summary>
		public static readonly string CST_DEFAULT_CONFIG_FILENAME				= "config.xml";
		public static readonly string CST_DEFAULT_CONFIG						= "global";
		/// <summary>
		/// The config home key and its .default twin both sit under constants.config.home.
		/// </summary>
		public static readonly string CST_CONFIG_HOME_KEY						= "constants.config.home";
		public static readonly string CST_DEFAULT_CONFIG_HOME_KEY				= "constants.config.home.default";

		/// <summary>
		/// Traces are configured at two levels: global keys under constants.traces.global and
		/// per-module keys under config.{0}.traces. Each level has a directory, type, filename and
		/// file entry, and the CST_DEFAULT_TRACE_* values are the matching defaults.
		/// </summary>
		public static readonly string CST_GLOBAL_TRACE_DIRECTORY_KEY	= "constants.traces.global.directory";
		public static readonly string CST_MODULE_TRACE_DIRECTORY_KEY	= "config.{0}.traces.directory";
		public static readonly string CST_GLOBAL_TRACE_TYPE_KEY			= "constants.traces.global.type";
		public static readonly string CST_MODULE_TRACE_TYPE_KEY			= "config.{0}.traces.type";
		/// <summary>
		/// The temp directory exists only per module; there is no global temp key.
		/// </summary>
		public static readonly string CST_MODULE_TEMP_DIRECTORY_KEY		= "config.{0}.temp.directory";
		public static readonly string CST_DEFAULT_TEMP_DIRECTORY		= "temp";
		public static readonly string CST_GLOBAL_TRACE_FILENAME_KEY		= "constants.traces.global.filename";
		public static readonly string CST_MODULE_TRACE_FILENAME_KEY		= "config.{0}.traces.filename";
		public static readonly string CST_GLOBAL_TRACE_FILE_KEY			= "constants.traces.global.file";
		public static readonly string CST_MODULE_TRACE_FILE_KEY			= "config.{0}.traces.file";
		public static readonly string CST_DEFAULT_TRACE_DIRECTORY		= "traces";
		/// <summary>
		/// Same text as the type that FileTrace.getTraceType returns and that TraceFactory.getTrace
		/// accepts.
		/// </summary>
		public static readonly string CST_DEFAULT_TRACE_TYPE			= "file";
		public static readonly string CST_DEFAULT_TRACE_FILENAME		= "gtace.tra";
		/// <summary>
		/// Name of a lock file, a value rather than a key.
		/// </summary>
		public static readonly string CST_LOCK_FILENAME					= "lock.lck";

		/// <summary>
		/// Platform key and separator key. UNIX, WIN32 and WIN64 are platform names, and the
		/// separators below are the path separators for the Unix and Windows families.
		/// </summary>
		public static readonly string CST_PLATFORM_KEY		= "constants.platform";
		public static readonly string CST_PLATFORMSEP_KEY	= "constants.platform.separator";
		public static readonly string CST_UNIX				= "UNIX";
		public static readonly string CST_WIN32				= "WIN32";
		public static readonly string CST_WIN64				= "WIN64";
		/// <summary>Name of the admin daemon's own installation solution (accepted by the solution name check).</summary>
		public static readonly string CST_INSTALL_SOLUTION_ADXADMIN = "SOLUTION_ADXADMIN_INSTALL";
		public static readonly string CST_UNIX_SEP			= "/";
		public static readonly string CST_WIN32_SEP			= "\\";
		public static readonly string CST_WIN32_X86			= "x86";
		public static readonly string CST_WIN32_AMD64		= "AMD64";
		public static readonly string CST_WIN32_IA64		= "IA64";
		/// <summary>
		/// Names of environment variables. PROCESSOR_ARCHITECTURE reports the process's
		/// architecture, such as x86, AMD64 or IA64 above. PROCESSOR_ARCHITEW6432 is set only for a
		/// 32-bit process on 64-bit Windows and holds the machine's own architecture.
		/// </summary>
		public static readonly string CST_WIN32_PROC_ARCH			= "PROCESSOR_ARCHITECTURE";
		public static readonly string CST_WIN32_PROCWOW6432_ARCH	= "PROCESSOR_ARCHITEW6432";

		/// <summary>
		/// Debug flag, once global and once per module through {0}.
		/// </summary>
		public static readonly string CST_GDEBUG_KEY		= "constant.global.debug";
		public static readonly string CST_BDEBUG_KEY		= "config.{0}.debug";
		/// <summary>
		/// Prefix shared by keys such as CST_HOME_KEY and CST_PLATFORM_KEY.
		/// </summary>
		public static readonly string CST_CONSTANT_PREFIX	= "constants.";

		/// <summary>
		/// Per-module resource locations. CST_MODULE_RESOURCES_INTEF_LANG_KEY has no placeholder
		/// and is the one language key among these shared by all modules.
		/// </summary>
		public static readonly string CST_MODULE_RESOURCES_DIRECTORY_KEY				= "config.{0}.resources.directory";
		public static readonly string CST_MODULE_RESOURCES_LANG_KEY						= "config.{0}.resources.language.lang";
		public static readonly string CST_MODULE_RESOURCES_INTEF_LANG_KEY				= "config.interface.lang";
		public static readonly string CST_MODULE_RESOURCES_LANG_TYPE_KEY				= "config.{0}.resources.language.type";
		public static readonly string CST_MODULE_RESOURCES_LANG_DIRECTORY_KEY			= "config.{0}.resources.language.directory";
		public static readonly string CST_MODULE_RESOURCES_DICTIONARY_DIRECTORY_KEY		= "config.{0}.resources.dictionary.directory";
		public static readonly string CST_MODULE_RESOURCES_ICONS_DIRECTORY_KEY			= "config.{0}.resources.icons.directory";
		public static readonly string CST_MODULE_RESOURCES_IMAGES_DIRECTORY_KEY			= "config.{0}.resources.images.directory";
		public static readonly string CST_MODULE_RESOURCES_HELP_DIRECTORY_KEY			= "config.{0}.resources.help.directory";

		/// <summary>
		/// Defaults for the resource keys above. The default language is also the dictionary's
		/// default, and an XML text file named "eng.xml" carries this language in XMLFileText.
		/// </summary>
		public static readonly string CST_DEFAULT_LANG					= "eng";
		public static readonly string CST_DICT_DEFAULT_LANG				= "eng";
		public static readonly string CST_DEFAULT_LANG_TYPE				= "xmlfile";
		public static readonly string CST_DEFAULT_MODULES_DIRECTORY		= "modules";
		public static readonly string CST_DEFAULT_LANG_DIRECTORY		= "languages";
		public static readonly string CST_DEFAULT_DICTIONARY_DIRECTORY	= "dictionary";
		public static readonly string CST_DEFAULT_ICONS_DIRECTORY		= "icons";
		public static readonly string CST_DEFAULT_IMAGES_DIRECTORY		= "images";
		public static readonly string CST_DEFAULT_RESOURCES_DIRECTORY	= "resources";
		public static readonly string CST_DEFAULT_HELP_DIRECTORY		= "help";

		/// <summary>
		/// Pieces for building keys instead of spelling them out: CST_MODULE_CONFIG_PREFIX +
		/// CST_CATEGORY_TRACE + CST_CATEGORY_TYPE gives "config.{0}.traces.type", the same text as
		/// CST_MODULE_TRACE_TYPE_KEY.
		/// </summary>
		public static readonly string CST_CONFIG_PREFIX			= "config";
		/// <summary>
		/// Static initializers run in declaration order, so CST_CONFIG_PREFIX must stay above this
		/// field. If it were moved below, it would still be null here and the result would be
		/// ".{0}".
		/// </summary>
		public static readonly string CST_MODULE_CONFIG_PREFIX	= CST_CONFIG_PREFIX + ".{0}";
		public static readonly string CST_CATEGORY_TRACE		= ".traces";
		public static readonly string CST_CATEGORY_TYPE			= ".type";
		public static readonly string CST_CATEGORY_FILE			= ".file";
		public static readonly string CST_CATEGORY_LANG			= ".lang";
		public static readonly string CST_CATEGORY_FILENAME		= ".filename";
		public static readonly string CST_CATEGORY_DIRECTORY	= ".directory";

		/// <summary>
		/// Per-module tool and communication keys: external editor and browser, protocol, short and
		/// long timeouts, and the state, host, port and level of communication traces.
		/// </summary>
		public static readonly string CST_MODULE_EDITOR_FILE_KEY			= "config.{0}.editor.file";
		public static readonly string CST_MODULE_BROWSER_FILE_KEY			= "config.{0}.browser.file";
		public static readonly string CST_MODULE_COMM_PROTOCOL_KEY			= "config.{0}.comm.protocol";
		public static readonly string CST_MODULE_COMM_TIMEOUT_SHORT_KEY		= "config.{0}.comm.timeout.short";
		public static readonly string CST_MODULE_COMM_TIMEOUT_LONG_KEY		= "config.{0}.comm.timeout.long";
		public static readonly string CST_MODULE_COMM_TIMEOUT_DEFAULT_KEY	= "config.{0}.comm.timeout.short";
		public static readonly string CST_MODULE_COMM_TRACES_STATE_KEY		= "config.{0}.comm.trace.state";
		public static readonly string CST_MODULE_COMM_TRACES_HOST_KEY		= "config.{0}.comm.trace.host";
		public static readonly string CST_MODULE_COMM_TRACES_PORT_KEY		= "config.{0}.comm.trace.port";
		public static readonly string CST_MODULE_COMM_TRACES_LEVEL_KEY		= "config.{0}.comm.trace.level";

		/// <summary>
		/// Opaque color: FromArgb with three arguments takes red 255, green 195 and blue 90, and
		/// sets alpha to 255.
		/// </summary>
		public static readonly Color updateColor = Color.FromArgb(255, 195, 90);

		/// <summary>
		/// These keys have no module placeholder, while the ADXD port and user also exist in
		/// per-module form with {0}.
		/// </summary>
		public static readonly string CST_MODULE_COMM_OLD_PROTOCOL_KEY			= "config.protocolversion";
		public static readonly string CST_MODULE_COMM_TIMEOUT_OLD_REPLY_KEY		= "config.timeout.reply";
		public static readonly string CST_MODULE_COMM_TIMEOUT_OLD_LONG_KEY		= "config.timeout.long";
		public static readonly string CST_MODULE_COMM_TIMEOUT_OLD_SEQ_KEY		= "config.timeout.sequence";
		public static readonly string CST_MODULE_OLD_ADXD_PORT					= "config.adxd.port";
		public static readonly string CST_MODULE_OLD_ADXD_USER					= "config.adxd.user";
		public static readonly string CST_MODULE_ADXD_PORT						= "config.{0}.adxd.port";
		public static readonly string CST_MODULE_ADXD_USER						= "config.{0}.adxd.user";
		public static readonly string CST_OLD_CONFIG_DEBUG_KEY					= "config.debug";

		/// <summary>
		/// Error names by code. Each entry reads "NAME, code, " and its code equals its index, from
		/// 0 to 107, so CST_SADFSQ_ERROR_LIST[53] is "ERR_ERDIVZ, 53, ". Splitting an entry on ','
		/// gives three parts: the name, the code with a leading space, and a single space.
		/// </summary>
		public static readonly string[] CST_SADFSQ_ERROR_LIST = new string[]
		{
			"ERR_NOERROR, 0, ",		"ERR_ERPAFPA, 1, ",		"ERR_ERPAOPA, 2, ",		"ERR_ERPAVIR, 3, ",
			"ERR_ERPAFON, 4, ",		"ERR_ERCARIN, 5, ",		"ERR_ERVARI, 6, ",		"ERR_ERCLAS, 7, ",
			"ERR_ERINDI, 8, ",		"ERR_ERPAZC, 9, ",		"ERR_ERMODE, 10, ",		"ERR_ERSQNG, 11, ",
			"ERR_ERTRIG, 12, ",		"ERR_ERHUGE, 13, ",		"ERR_ERLOGN, 14, ",		"ERR_ERTRIH, 15, ",
			"ERR_ERFACT, 16, ",		"ERR_ERINEG, 17, ",		"ERR_ERNULI, 18, ",		"ERR_INCFIC, 19, ",
			"ERR_PAFIC, 20, ",		"ERR_PACLE, 21, ",		"ERR_MODIN, 22, ",		"ERR_ERISAM, 23, ",
			"ERR_ERGFIC, 24, ",		"ERR_ERSYST, 25, ",		"ERR_ERINT, 26, ",		"ERR_ERACCE, 27, ",
			"ERR_ERREOP, 28, ",		"ERR_TROFIC, 29, ",		"ERR_PAFIAS, 30, ",		"ERR_PLUMEM, 31, ",
			"ERR_ERRET, 32, ",		"ERR_EREX, 33, ",		"ERR_ERVARC, 34, ",		"ERR_ERPATB, 35, ",
			"ERR_NOFEN, 36, ",		"ERR_ERMABR, 37, ",		"ERR_TROPRO, 38, ",		"ERR_ERLAB, 39, ",
			"ERR_ERECR, 40, ",		"ERR_ERLOOP, 41, ",		"ERR_ERTROM, 42, ",		"ERR_FISLOCK, 43, ",
			"ERR_ERMDISK, 44, ",	"ERR_ERAPL, 45, ",		"ERR_ERIMP, 46, ",		"ERR_ERPAMK, 47, ",
			"ERR_PADTRAN, 48, ",	"ERR_DEJTRAN, 49, ",	"ERR_ERDOM, 50, ",		"ERR_ERDCB, 51, ",
			"ERR_ERLOGZ, 52, ",		"ERR_ERDIVZ, 53, ",		"ERR_ERSRAP, 54, ",		"ERR_ERDIM, 55, ",
			"ERR_ERDATE, 56, ",		"ERR_ERSEEK, 57, ",		"ERR_ERMESS, 58, ",		"ERR_ETRETA, 59, ",
			"ERR_ERCHAN, 60, ",		"ERR_ERVEX, 61, ",		"ERR_EREADONLY, 62, ",	"ERR_ACEXIMP, 63, ",
			"ERR_NOPROC, 64, ",		"ERR_ERULIM, 65, ",		"ERR_ERFNAM, 66, ",		"ERR_ERTRAD, 67, ",
			"ERR_ERTRAP, 68, ",		"ERR_ERARGNO, 69, ",	"ERR_ERARGTY, 70, ",	"ERR_CLOTRAN, 71, ",
			"ERR_ERADNS, 72, ",		"ERR_ERAPIN, 73, ",		"ERR_ERAPAD, 74, ",		"ERR_ERORA, 75, ",
			"ERR_ERING, 76, ",		"ERR_ERRTOM, 77, ",		"ERR_ERTRAN, 78, ",		"ERR_ERTRWD, 79, ",
			"ERR_ETERIN, 80, ",		"ERR_ENAREA, 81, ",		"ERR_ERTROFORM, 82, ",	"ERR_EROUVFORM, 83, ",
			"ERR_EROBEX, 84, ",		"ERR_ERTROS, 85, ",		"ERR_ERPASL, 86, ",		"ERR_ERDJSL, 87, ",
			"ERR_ERPERM, 88, ",		"ERR_ERUDB, 89, ",		"ERR_ERVBS, 90, ",		"ERR_ERTROL, 91, ",
			"ERR_ERDUPK, 92, ",		"ERR_ERLDAP, 93, ",		"ERR_ERKROS, 94, ",		"ERR_ERKEXP, 95, ",
			"ERR_ERKAUT, 96, ",		"ERR_ERKDEL, 97, ",		"ERR_ERKCLK, 98, ",		"ERR_ERATXHD, 99, ",
			"ERR_ERATXFFRE, 100, ",	"ERR_ERATXFFRE, 101, ",	"ERR_ERATXFFRE, 102, ",	"ERR_ERATXFFRE, 103, ",
			"ERR_ERATXFFRE, 104, ",	"ERR_ERTRPC, 105, ",	"ERR_ERACTB, 106, ",	"ERR_ERPAFICARC, 107, "
		};
	}
}
