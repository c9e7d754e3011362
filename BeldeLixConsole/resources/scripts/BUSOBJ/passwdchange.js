// Changes the password of the Business Objects Administrator account.
// cscript passwdchange.js /NewPassword "new" /Password "current" [/CMS name]
// Writes passwdchange.log beside itself; the console reads "Successfully changed password" there.
// The console passes each value after its switch ("/Password value"), so values are read by position.
function arg(name)
{
	for (var i = 0; i < WScript.Arguments.length - 1; i++)
		if (WScript.Arguments(i).toLowerCase() == "/" + name.toLowerCase()) return WScript.Arguments(i + 1);
	return "";
}
var fso = new ActiveXObject("Scripting.FileSystemObject");
var log = fso.CreateTextFile(WScript.ScriptFullName.replace(/\.js$/i, ".log"), true);
try
{
	var cms = arg("CMS") != "" ? arg("CMS") : WScript.CreateObject("WScript.Network").ComputerName;
	var session = new ActiveXObject("CrystalEnterprise.SessionMgr").Logon("Administrator", arg("Password"), cms, "secEnterprise");
	var infoStore = session.Service("", "InfoStore");
	var users = infoStore.Query("SELECT SI_ID FROM CI_SYSTEMOBJECTS WHERE SI_PROGID='CrystalEnterprise.User' AND SI_NAME='Administrator'");
	users.Item(1).PluginInterface.ChangePassword(arg("Password"), arg("NewPassword"));
	infoStore.Commit(users);
	log.WriteLine("Successfully changed password");
}
catch (e)
{
	log.WriteLine("Password change failed: " + e.description);
}
log.Close();
