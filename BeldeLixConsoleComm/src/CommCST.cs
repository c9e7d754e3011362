using System;
namespace BeldeLix.Console.Comm
{
	/// <summary>
	/// Valeurs constantes pour le module de Comm
	/// </summary>
	public class CommCST
	{
		/// <summary>
		/// Holds only static values; an instance has no use.
		/// </summary>
		public CommCST()
		{
		}

		#region Message CST Codes
		/// <summary>
		/// préfixe des messages d'erreur
		/// </summary>
		public static readonly String CST_ERR_MESSAGE_PREFIX = "ERR_";
		/// <summary>
		/// erreur générique
		/// </summary>
		public static readonly String ERR_COMM_FAILURE = "ERR_COMM_FAILURE";
		#endregion

		/// <summary>
		/// Clé du répertoire ADX
		/// </summary>
		public static readonly String CST_ADXDIR = "ADXDIR";

		/// <summary>
		/// version par défaut du protocole
		/// </summary>
		public static readonly String CST_DEFAULT_COMM_PROTOCOL = com.adonix.x3.comm.util.CCommConfig.PROTOCOL_CURENT_VERSION;
		/// <summary>
		/// timeout de transaction par défaut
		/// </summary>
		public static readonly int CST_DEFAULT_COMM_TIMEOUT = 100000;
		/// <summary>
		/// timeout de transaction par défaut
		/// </summary>
		public static readonly int CST_DEFAULT_COMM_LONG_TIMEOUT = 7200000;
		/// <summary>
		/// indiquant si les traces de comm sont activées
		/// </summary>
		public static readonly bool CST_DEFAULT_COMM_TRACES_STATES = false;
		/// <summary>
		/// host des traces de comm
		/// </summary>
		public static readonly String CST_DEFAULT_COMM_TRACES_HOST = "localhost";
		/// <summary>
		/// port des traces de comm
		/// </summary>
		public static readonly int CST_DEFAULT_COMM_TRACES_PORT = 1515;
		/// <summary>
		/// niveau des traces de comm
		/// </summary>
		public static readonly int CST_DEFAULT_COMM_TRACES_LEVEL = 9;
		/// <summary>
		/// module du port adxd
		/// </summary>
		public static readonly String CST_MODULE_ADXD_PORT = "config.{0}.adxd.port";
		/// <summary>
		/// module du port adxd par défault
		/// </summary>
		public static readonly String CST_MODULE_DEFAULT_ADXD_PORT = "config.adxd.port";
		/// <summary>
		/// module du user adxd
		/// </summary>
		public static readonly String CST_MODULE_ADXD_USER = "config.{0}.adxd.user";
		/// <summary>
		/// module du user adxd par defaut
		/// </summary>
		public static readonly String CST_MODULE_DEFAULT_ADXD_USER = "config.adxd.user";
		/// <summary>
		/// port adxd par défaut
		/// </summary>
		public static readonly String CST_DEFAULT_ADXD_PORT = "1818";
		/// <summary>
		/// user adxd par défaut lors de la création d'une serveur
		/// </summary>
		public static readonly String CST_DEFAULT_ADXD_USER = "Administrateur";
	}
}
