using System;
using com.adonix.tracecli;

using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.Comm.Client
{
	/// <summary> toolkit for fluxstream 130000
	/// </summary>
	public class SadFsqV130:SadFsq
	{
		/// <summary> version number of protocol </summary>
		protected override int ProtocolNum {get{return 130000;}}
		/// <summary> unique key for pooling </summary>
		protected override String PoolKey
		{
			// The key joins config name, host, port, user, password and protocol number, then
			// trims and lowercases all but the password, so two clients share a pool entry only
			// when all six match, case-insensitively except the password, which must match
			// exactly; a change to any of them, including the password, gives a new key.
			get
			{
				return (_cfgContext.CONFIGNAME+"_"+getHostName()+"_"+getPort()+"_"+getUser()+"_").Trim().ToLower()+getPwd()+"_"+ProtocolNum;
			}
		}		

		#region Constructors
			
		public SadFsqV130(String pstrHostName, String pstrPort, Config pConfig) : base(pstrHostName, pstrPort, pConfig)
		{
		}

		public SadFsqV130(String pstrHostName, String pstrPort, String pstrUser, Config pConfig) : base(pstrHostName, pstrPort, pstrUser, pConfig){}

		public SadFsqV130(String pstrHostName, String pstrPort, String pstrUser, String pstrPwd, Config pConfig) : base(pstrHostName, pstrPort, pstrUser, pstrPwd, pConfig){}

		public SadFsqV130(Serveur pSrv, Config pConfig) : base(pSrv, pConfig){}
		#endregion constructors
		/// <summary>
		/// Overrides the base close with a no-op, so closing a client of this version releases
		/// nothing here.
		/// </summary>
		public override void close()
		{
			//do nothing
		}
	} //SadFsqV130
}
