// Adds or removes a licence key of the Business Objects server.
// cscript scriptlicensekey.js /Command add|remove /License KEY /Password "admin password" [/CMS name]
// Prints the name of its log (beside itself); the console reads "Added License Key" or
// "Removed License Key" there.
// The console passes each value after its switch ("/Password value"), so values are read by position.
function arg(name)
{
	for (var i = 0; i < WScript.Arguments.length - 1; i++)
		if (WScript.Arguments(i).toLowerCase() == "/" + name.toLowerCase()) return WScript.Arguments(i + 1);
	return "";
}
var fso = new ActiveXObject("Scripting.FileSystemObject");
var logName = fso.GetBaseName(WScript.ScriptFullName) + ".log";
var log = fso.CreateTextFile(fso.BuildPath(fso.GetParentFolderName(WScript.ScriptFullName), logName), true);
WScript.Echo(logName);
try
{
	var cms = arg("CMS") != "" ? arg("CMS") : WScript.CreateObject("WScript.Network").ComputerName;
	var session = new ActiveXObject("CrystalEnterprise.SessionMgr").Logon("Administrator", arg("Password"), cms, "secEnterprise");
	var infoStore = session.Service("", "InfoStore");
	var key = arg("License");
	if (arg("Command") == "add")
	{
		var keys = infoStore.NewInfoObjectCollection();
		var obj = keys.Add(infoStore.PluginManager.PluginInfo("CrystalEnterprise.LicenseKey"));
		obj.Title = key;
		obj.PluginInterface.LicenseKey = key;
		infoStore.Commit(keys);
		log.WriteLine("Added License Key " + key);
	}
	else
	{
		var found = infoStore.Query("SELECT SI_ID FROM CI_SYSTEMOBJECTS WHERE SI_PROGID='CrystalEnterprise.LicenseKey' AND SI_NAME='" + key + "'");
		if (found.Count > 0)
		{
			found.Delete(found.Item(1));
			infoStore.Commit(found);
			log.WriteLine("Removed License Key " + key);
		}
		else
		{
			log.WriteLine("License Key not found " + key);
		}
	}
}
catch (e)
{
	log.WriteLine("License key command failed: " + e.description);
}
log.Close();
