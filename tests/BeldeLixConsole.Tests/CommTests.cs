/*
 * Runs the client side of the host daemon against this machine. The account store round trips
 * through an export file, with crypted passwords. AdxAdmin connects and reads and writes the
 * install and solution lists, and SadFsq moves files and runs commands. xUnit builds a new
 * instance for each test, so the constructor runs before every test. It calls TestHost.Init first,
 * then reads the global config and gives ServeurProvider a virtual console.
 */
using System.IO;
using System.Xml;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.Launcher;
using BeldeLix.Console.Resources.Configuration;
using Xunit;

namespace BeldeLix.Console.Tests
{
	public class CommTests
	{
		private readonly Config _cfg;

		public CommTests()
		{
			TestHost.Init();
			_cfg = Config.getConfig();
			ServeurProvider.init(new CVirtualConsole());
		}

		private AdxAdmin Admin(string host, string pwd)
		{
			// Every daemon call in these tests uses port 1818; only the pwd and host change
			// between cases.
			return new AdxAdmin(host, "1818", TestHost.User, pwd, _cfg);
		}

		[Fact]
		public void AccountsRoundTripThroughAdxAccountsFile()
		{
			// A host never stored still yields an account: the test expects the port from
			// config.global.adxd.port and the user Administrateur.
			Serveur unknown = ServeurProvider.getServeur("never.seen.example", _cfg);
			Assert.Equal(_cfg.getValue("config.global.adxd.port"), unknown.getPort());
			Assert.Equal("Administrateur", unknown.getUser());

			// Port 1819 differs from the default, so reading 1819 back proves the entry came from
			// the file; the password is crypted before it is stored.
			ServeurProvider.setServeur(new Serveur("localhost", "1819", TestHost.User, AdxServeur.cryptPasswd(TestHost.Password), _cfg), _cfg);
			string file = Path.Combine(TestHost.Root, "accounts-export.xml");
			Assert.True(ServeurProvider.saveFile(file, _cfg));
			Assert.Contains("CRYPT:", File.ReadAllText(file));
			Assert.True(ServeurProvider.loadFile(file, _cfg));
			Serveur back = ServeurProvider.getServeur("localhost", _cfg);
			Assert.Equal("1819", back.getPort());
			// The export holds the password with a CRYPT: prefix, and decryptPasswd turns the
			// reloaded value back into the clear password.
			Assert.Equal(TestHost.Password, AdxServeur.decryptPasswd(back.getPwd()));
		}

		[Fact]
		public void AdminDaemonConnectsOnlyThisMachineWithItsAccount()
		{
			AdxAdmin ok = Admin("localhost", TestHost.Password);
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, ok.connect());
			Assert.Equal(ConfigCST.CST_UNIX, ok.getPlatForm());
			Assert.Equal(TestHost.AdxDir, ok.getAdxDir());
			// A bad password and an unreachable host give different error strings, ERR_CANT_LAUNCH
			// and ERR_CANT_OPEN_SERVER; the .invalid name never resolves.
			Assert.Equal("ERR_CANT_LAUNCH", Admin("localhost", "wrong").connect());
			Assert.Equal("ERR_CANT_OPEN_SERVER", Admin("no-such-host.invalid", TestHost.Password).connect());
		}

		[Fact]
		public void InstallAndSolutionListsAreReadAndWrittenWithBackup()
		{
			// The seeded module names server x, yet the test expects the component to report
			// localhost.
			File.WriteAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml"),
				"<install><module name=\"W1\" type=\"APACHE\" family=\"WEB\"><component.web.servername>x</component.web.servername><component.web.installstatus>idle</component.web.installstatus></module></install>");
			AdxAdmin adm = Admin("localhost", TestHost.Password);
			CAdxInstall inst;
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, adm.getAdxInstall(out inst));
			IAdxComponent web = (IAdxComponent) inst.Components[0];
			Assert.Equal("localhost", web.ServerName);
			web.Status = CAdxComponentStatus.ACTIVE;
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, adm.setAdxInstall(inst));
			Assert.Contains("<component.web.installstatus>active<", File.ReadAllText(Path.Combine(TestHost.AdxDir, "inst/adxinstalls.xml")));
			// setAdxInstall must both rewrite the status as active and leave at least one file in
			// AdxInstalls_Backup.
			Assert.NotEmpty(Directory.GetFiles(Path.Combine(TestHost.AdxDir, "inst/AdxInstalls_Backup")));

			XmlDocument list;
			// With listsolutions.xml gone, getListSolution still succeeds and returns a document
			// whose root is solutions.
			File.Delete(Path.Combine(TestHost.AdxDir, "inst/listsolutions.xml"));
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, adm.getListSolution(out list));
			Assert.Equal("solutions", list.DocumentElement.Name);
			// The same document is reloaded with one solution S1, then read back through the typed
			// overload and indexed by name.
			list.LoadXml("<solutions><solution name=\"S1\" type=\"X\"><label>L</label><comment/><servername>localhost</servername><configpath>/p</configpath></solution></solutions>");
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, adm.setListSolution(list));
			CAdxSolutionList sols;
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, adm.getListSolution(out sols));
			Assert.Equal("L", ((IAdxSolution) sols["S1"]).Label);
		}

		[Fact]
		public void RemoteFilesAndCommandsWorkOnTheHost()
		{
			SadFsq fsq = new SadFsq("localhost", "1818", TestHost.User, TestHost.Password, _cfg);
			string remote = TestHost.AdxDir + "/tmp/f.txt";
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, fsq.putFile(remote, "hello"));
			string content;
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, fsq.readFile(remote, out content));
			Assert.Equal("hello", content);
			ulong size;
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, fsq.getFileSize(remote, out size));
			// 5 is the length of hello.
			Assert.Equal(5UL, size);
			string local = Path.Combine(TestHost.Root, "copy.txt");
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, fsq.getFile(remote, local));
			// The local copy made by getFile is sent back under a second remote name, and that
			// name is then checked for existence.
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, fsq.copyFile(local, remote + "2"));
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, fsq.isFileExist(remote + "2"));

			string stdout, stderr;
			Assert.Equal(AdxServeur.CST_RESPONSE_OK, fsq.runCmd("cat " + remote + "2; echo ' world'", out stdout, out stderr));
			Assert.Equal("hello world", stdout.Trim());
			// echo exits with status 0, so the test expects NOK to come from the text written to
			// stderr.
			Assert.Equal(AdxServeur.CST_RESPONSE_NOK, fsq.runCmd("echo oops 1>&2", out stdout, out stderr));

			Assert.Equal(AdxServeur.CST_RESPONSE_OK, fsq.delFile(remote));
			// After deletion readFile returns the error prefix, FILE_NOT_FOUND and the path in
			// brackets, instead of OK.
			Assert.Equal(CommCST.CST_ERR_MESSAGE_PREFIX + "FILE_NOT_FOUND (" + remote + ")", fsq.readFile(remote, out content));
			Assert.Equal(TestHost.AdxDir, new AdxdWhat("localhost", "1818", TestHost.User, TestHost.Password, _cfg).AskWhat("ADXDIR"));
		}
	}
}
