namespace BeldeLix.Console.Webserver.Components
{
	/// <summary>Indexes in the publications pane's image list (appliverrou16, fld16, hfld16, main16, runtime16, test16, ... verrou16).</summary>
	public enum TabPanesImages
	{
		APPLIINOSTALL = 0,
		FOLDERARCHIVE = 2,
		SERVER = 3,
		SPROXYSERVER = 4,
		PROXYSERVER = 5,
		LOCKED = 12
	}
}
