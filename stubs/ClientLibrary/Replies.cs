// Stand-in for the outside client library's reply, trace and utility types (com.adonix.*).
// The real library talks to remote admin daemons; this one makes this machine the host (see LocalHost).
using System;
using System.Collections;
using System.Text;

namespace com.adonix.util.reply
{
	/// <summary>One message of a reply.</summary>
	public class CMessage
	{
		private readonly string _mess;
		public CMessage(string mess) { _mess = mess; }
		public string getMess() { return _mess; }
	}

	/// <summary>The messages of a reply.</summary>
	public class CMessages
	{
		private readonly ArrayList _list = new ArrayList();
		public void add(string mess) { _list.Add(new CMessage(mess)); }
		public int getNbMessages() { return _list.Count; }
		public string getMess(int i) { return ((CMessage) _list[i]).getMess(); }
		public CMessage getFirstMessage() { return _list.Count > 0 ? (CMessage) _list[0] : new CMessage(""); }
	}

	/// <summary>A reply with its messages.</summary>
	public class CReply
	{
		protected readonly CMessages _messages = new CMessages();
		public CMessages getMessages() { return _messages; }
		public virtual string toStringDescr()
		{
			StringBuilder sb = new StringBuilder(GetType().Name);
			for (int i = 0; i < _messages.getNbMessages(); i++) sb.Append(" | ").Append(_messages.getMess(i));
			return sb.ToString();
		}
	}
}

namespace com.adonix.x3.comm.util
{
	using com.adonix.util.reply;

	/// <summary>A communication reply: ok or not, a reason, a text or binary value.</summary>
	public class CCommReply : CReply
	{
		protected bool _ok = true;
		protected string _why;
		protected string _strValue;
		protected byte[] _binValue;

		public bool isOk() { return _ok; }
		public string getWhyString() { return _why; }
		public string getStrValue() { return _strValue; }
		public byte[] getBinValue() { return _binValue; }

		public void setValue(string value) { _strValue = value; }
		public void setValue(byte[] value) { _binValue = value; }
		/// <summary>Marks the reply as failed with one message (why stays null).</summary>
		public void fail(string message) { _ok = false; _messages.add(message); }
		public override string toStringDescr() { return base.toStringDescr() + (_ok ? " OK" : " NOK"); }
	}

	/// <summary>Date helpers.</summary>
	public class CStringFacilities
	{
		public static string getValueTimeStringAAAAMMJJ() { return DateTime.Now.ToString("yyyyMMdd"); }
	}

	/// <summary>Communication settings.</summary>
	public class CCommConfig
	{
		public static readonly string PROTOCOL_CURENT_VERSION = "150066";
	}

	/// <summary>The library's background sequence cleaner: nothing runs in the background here.</summary>
	public class CSequenceCleaner
	{
		private static readonly CSequenceCleaner _instance = new CSequenceCleaner();
		public static CSequenceCleaner getSequenceCleaner() { return _instance; }
		public void end() { }
	}
}

namespace com.adonix.util.encoder
{
	/// <summary>The "CRYPT:" password form: this stand-in's own reversible encoding.</summary>
	public class CCrypton
	{
		private const string PREFIX = "CRYPT:";
		private const byte KEY = 0x5A;

		public static string X3CryptPrefixedString(string plain)
		{
			byte[] bytes = Encoding.UTF8.GetBytes(plain ?? "");
			for (int i = 0; i < bytes.Length; i++) bytes[i] ^= KEY;
			return PREFIX + Convert.ToBase64String(bytes);
		}

		public static string X3DecryptPrefixedString(string crypted)
		{
			if (crypted == null || !crypted.StartsWith(PREFIX)) return crypted;
			try
			{
				byte[] bytes = Convert.FromBase64String(crypted.Substring(PREFIX.Length));
				for (int i = 0; i < bytes.Length; i++) bytes[i] ^= KEY;
				return Encoding.UTF8.GetString(bytes);
			}
			catch (FormatException)
			{
				return "";
			}
		}
	}
}

namespace com.adonix.tracecli
{
	/// <summary>A trace channel.</summary>
	public interface ITracer
	{
	}

	/// <summary>A trace buffer.</summary>
	public class CTraceBuffer
	{
	}

	/// <summary>A tracer that traces nothing.</summary>
	public class CTracerNull : ITracer
	{
		private static readonly CTracerNull _instance = new CTracerNull();
		public static ITracer getInstance() { return _instance; }
	}

	/// <summary>The trace client; traces go nowhere on this machine.</summary>
	public class CTraceCli
	{
		public CTraceCli(string cfgName, bool on, string host, int port) { }
		public ITracer newChanel(string name, int level) { return CTracerNull.getInstance(); }
		public void closeAllChanels() { }
		public void destroyAllChanels() { }
	}
}

namespace java.lang
{
	/// <summary>A string buffer.</summary>
	public class StringBuffer
	{
	}
}
