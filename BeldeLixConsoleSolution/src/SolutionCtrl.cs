using System;
using System.Xml;
using System.IO;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Text.RegularExpressions;
using BeldeLix.Console.AdxComponents;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Solution.ResultPanes;
using BeldeLix.Console.Solution.Forms;
using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.ModulesCommons;
using BeldeLix.Console.ModulesCommons.ResultPanes;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Traces;
using log4net;

namespace BeldeLix.Console.Solution
{
	/// <summary>
	/// Controller of the solution module.
	/// </summary>
	public class SolutionCtrl:ModuleCtrl
	{

		/// <summary>
		/// One logger serves the whole class and is named after the declaring type found by
		/// reflection. Every instance writes through it, and each method checks the level before it
		/// builds its message strings, so a disabled level costs no string concatenation.
		/// </summary>
		private static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

		#region Attributs

		/// <summary>
		/// The module whose solution list, toolbar and menu this controller edits. The constructor
		/// sets it and ModuleSolution can replace it, but the static list delegate registered in
		/// the constructor stays bound to the module given at construction.
		/// </summary>
		private ModuleSolution _moduleSolution;
		/// <summary>
		/// Scope pane supplied at construction. It provides the console, createElements rebuilds it
		/// after a deletion, and its loadSolution call must succeed before any result pane is
		/// shown.
		/// </summary>
		private SolutionScopePane _moduleSolutionScopePane;
		#endregion

		#region Accesseurs

		public ModuleSolution ModuleSolution{
			get{
				return this._moduleSolution;
			}
			// Assigning here replaces the module for later calls only. The scope pane field and
			// the registered getSolutionList delegate keep what the constructor gave them.
			set{
				this._moduleSolution = value;
			}
		}
		#endregion
	
		/// <summary>
		/// The same module and pane go to the base controller as IModule and IModuleScopePane and
		/// are also kept here with their concrete types. The pane must already own its console,
		/// because the constructor reads it before any other member can run.
		/// </summary>
		public SolutionCtrl(ModuleSolution pmoduleSolution, SolutionScopePane pmoduleSolutionScopePane, Config pcfgConfig):base((IModule)pmoduleSolution, (IModuleScopePane)pmoduleSolutionScopePane, pcfgConfig)
		{

			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[pmoduleSolution=\"" + pmoduleSolution + "\",pmoduleSolutionScopePane=\"" + pmoduleSolutionScopePane + "\",pcfgConfig=\"" + pcfgConfig + "\"]");

			this._moduleSolution = pmoduleSolution;
			this._moduleSolutionScopePane = pmoduleSolutionScopePane;
			// Every dialog, status text and panel switch in this class goes through this console,
			// so it must be set before any other member is called.
			this._console = this._moduleSolutionScopePane.Console;
			this._cfgConfig = pcfgConfig;
			// _traceHelper is the configuration's MODULETRACE. The methods use it and
			// _cfgConfig.MODULETRACE interchangeably, so both write to the same trace.
			this._traceHelper = this._cfgConfig.MODULETRACE;
			// _textHelper turns message keys such as errLoadDict into localized text. It also
			// supplies the language code that the choice-list builders below use as an element
			// name.
			this._textHelper = RessourceHelper.getText(this._cfgConfig);

			// getSolutionListDelegate is static on ModuleCtrl. Building another SolutionCtrl
			// replaces it, so code that calls the delegate reaches the getSolutionList of the last
			// module passed to a constructor.
			ModuleCtrl.getSolutionListDelegate = new getSolutionList(_moduleSolution.getSolutionList);
		}

		/// <summary>
		///		Delete Solution
		/// </summary>
		public bool DelSolution(IAdxSolution padxSol)
		{

			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[padxSol=\"" + padxSol + "\"]");

			// Clearing the module panel can be refused. In that case nothing is deleted and false
			// is returned.
			if (this._console.setModulePanel(null))
			{
				try
				{
					// A failure inside DelSolution is only logged. The method still rebuilds the
					// scope pane and returns true, so the return value reports only that the
					// module panel was cleared.
					this._moduleSolution.DelSolution(padxSol);
				}
				catch (Exception e)
				{
					if (log.IsErrorEnabled) log.Error("Could not save Solutions !", e);
				}
				// The scope pane tree is rebuilt from the module's list so the removed solution
				// drops out of navigation, whether or not DelSolution threw.
				this._moduleSolutionScopePane.createElements();
				return true;
			}
			return false;
		}

		/// <summary>
		///		Reload Solution from its host
		/// </summary>
		public bool loadSolution(IAdxSolution padxSol)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[padxSol=\"" + padxSol + "\"]");

			// Taken before reloading. When any main component was missing, versions are fetched
			// again for every component once the XML is parsed.
			bool bolSolAdxNoComponents = (padxSol.ComponentApplication == null || padxSol.ComponentDatabase == null || padxSol.ComponentRuntimeMain == null);
			this._console.StatusText = this._textHelper.getText("msgLoadSolution");
			this._cfgConfig.MODULETRACE.info(this._textHelper.getText("msgLoadSolution"));
			// trcModule is the same trace object as _cfgConfig.MODULETRACE, held in a local for
			// the next call only.
			ITrace trcModule = this._cfgConfig.MODULETRACE;

			trcModule.info("[solution=\"" + padxSol.Name + "\",type=\"" + padxSol.Type + "\",server=\"" + padxSol.Server + "\",path=\"" + padxSol.ConfigPath + "\"]");

			// The host comes from the solution's own Server field. When chargeServeur returns
			// false no alert has been opened yet, so only the status text is set before the method
			// returns false.
			Serveur srv = ServeurProvider.getServeur(padxSol.Server, this._cfgConfig);
			if (!this.chargeServeur(srv, this._cfgConfig))
			{
				this._console.StatusText = this._textHelper.getText("errCanGetSolution");
				return false;
			}
			// From here on an info alert is open. Each failure branch below closes it before
			// showing its message box, and the success path closes it at the end.
			this._console.FastDialog.alert(IConsoleAlertIcon.Info, this._textHelper.getText("msgLoadSolution"));

			// The admin connection uses the host's stored user and password. It is closed right
			// after the list is fetched and before the reply is checked, so no failure branch has
			// to close it.
			AdxAdmin admn = new AdxAdmin(srv.getHostName(), srv.getPort(), srv.getUser(), srv.getPwd(), this._cfgConfig);


			CAdxSolutionList csList = null;
			string response = admn.getListSolution(out csList);
			admn.close();
			if (response != AdxServeur.CST_RESPONSE_OK)
			{
				this._console.FastDialog.closeAlert();
				MessageBox.Show(this._textHelper.getText("errCanGetListSolution") + "\n" + response, this._textHelper.getText("msgLoadSolution"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				return false;
			}

			IAdxSolution csol = null;
			// The host list is searched by exact, case-sensitive name, and the first entry whose
			// Name matches wins. Without a match the solution counts as absent from its host and
			// false is returned after an error dialog.
			foreach (IAdxSolution sol in csList.Values)
			{
				if (sol.Name == padxSol.Name)
				{
					csol = sol;
					break;
				}
			}
			if (csol != null)
			{
				// The host's comment, path, type and label overwrite the local ones before
				// anything is downloaded. The server is stored as a full host name so later
				// lookups by Server resolve the same way.
				padxSol.Comment = csol.Comment;
				padxSol.ConfigPath = csol.ConfigPath;
				padxSol.Type = csol.Type;
				padxSol.Label = csol.Label;
				padxSol.Server = Serveur.getFullHostName(csol.Server, this._cfgConfig);

				// The entry is removed and added again so the console list holds this object under
				// its current name, then it is saved.
				this._moduleSolution.DelSolution(padxSol);
				this._moduleSolution.getSolutionList().Add(padxSol.Name, padxSol);
				this._moduleSolution.saveSolutions();
			}
			else
			{
				this._console.FastDialog.closeAlert();
				MessageBox.Show(this._textHelper.getText("errCanGetSolution") + "\n" + response, this._textHelper.getText("msgLoadSolution"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				return false;
			}

			// The SadFsq client reports the host platform, which picks the separator between
			// ConfigPath and solution.xml. The path therefore uses the ConfigPath just refreshed
			// from the host list, not the one held before the reload.
			SadFsq sdfsq = new SadFsq(srv, this._cfgConfig);
			string path = padxSol.ConfigPath + ((sdfsq.PlateForm == ConfigCST.CST_UNIX) ? ConfigCST.CST_UNIX_SEP : ConfigCST.CST_WIN32_SEP) + "solution.xml";
			// A random file name in the local temp directory holds the downloaded solution.xml. It
			// is deleted after parsing, and a failed delete is only logged.
			string strTempFile = RessourceHelper.getTempDirectory(this._cfgConfig) + Config.PLATFORMSEP + Convert.ToString(Config.RANDOM_GENERATOR.Next()) + ".xml";

			// The download result is kept, the SadFsq connection is closed at once, and only then
			// is the result checked, so each outcome leaves the connection closed.
			response = sdfsq.getFile(path, strTempFile);
			sdfsq.close();

			if (response != AdxServeur.CST_RESPONSE_OK)
			{
				this._console.FastDialog.closeAlert();
				MessageBox.Show(this._textHelper.getText("errCanGetSolution") + "\n" + path + "\n" + response, this._textHelper.getText("msgLoadSolution"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				return false;
			}


			XmlDocument dom = new XmlDocument();
			// No resolver is set, so a downloaded document cannot pull in external entities or
			// DTDs.
			dom.XmlResolver = null;
			try
			{
				// A parse failure shows errInvalidXml with the remote path and the parser message
				// and returns false without calling fromXml, so the solution keeps only the list
				// fields set above.
				dom.Load(strTempFile);
			}
			catch (Exception e)
			{
				this._console.FastDialog.closeAlert();
				MessageBox.Show(this._textHelper.getText("errInvalidXml") + "\n" + path + "\n" + e.Message, this._textHelper.getText("msgLoadSolution"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				return false;
			}

			try
			{
				File.Delete(strTempFile);
			}
			catch (Exception e)
			{
				this._cfgConfig.MODULETRACE.error(e);
			}


			// fromXml returns the object used from here on. The host list fields are then applied
			// again, because the file may carry other values.
			padxSol = padxSol.fromXml(dom);
			// padxSol is a value parameter, so assigning fromXml's result does not change the
			// caller's reference. The caller keeps the object it passed, the one that received the
			// list fields and was stored in the console list above.
			padxSol.Comment = csol.Comment;
			padxSol.ConfigPath = csol.ConfigPath;
			padxSol.Type = csol.Type;
			padxSol.Label = csol.Label;
			padxSol.Server = Serveur.getFullHostName(csol.Server, this._cfgConfig);

			// The flag was computed from the object passed in, before the reload. Versions are
			// fetched when that object lacked the application, database or main runtime component,
			// even if the parsed file has them.
			if (bolSolAdxNoComponents)
			{
				string version = "";
				// The out value is overwritten on each pass and never read here. The loop runs
				// only for the getComponentVersion call on each component of the parsed solution.
				foreach (IAdxComponent comp in padxSol.Components)
					getComponentVersion(comp, out version, false, this._cfgConfig);
			}

			// Only the success path ends with msgLoadEnd in the status bar. Failure paths leave
			// either the loading text or the errCanGetSolution text.
			this._console.FastDialog.closeAlert();
			this._console.StatusText = this._textHelper.getText("msgLoadEnd");
			return true;
		}

		/// <summary>
		///		Save solution on its host
		/// </summary>
		public bool saveSolution(IAdxSolution _padxSolution, bool _pbConfirm, Config _pConfig)
		{
			// The server is resolved with the caller's configuration _pConfig, while chargeServeur
			// and the message texts use the controller's own configuration and text helper.
			Serveur srv = ServeurProvider.getServeur(_padxSolution.Server, _pConfig);
			// _pbConfirm switches between interactive and silent modes. When it is false,
			// chargeServeur is skipped and no alert, cursor change or message box appears, which
			// is how createSolutionFromTarget calls this method.
			if (_pbConfirm)
				if (!this.chargeServeur(srv, this._cfgConfig))
					return false;
			if (_pbConfirm)
				this._moduleSolution.ModuleScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, this._textHelper.getText("msgSaveSolution"));
			try
			{
				// Everything from here on sits in a try, so any exception, including one from the
				// AdxAdmin constructor, returns false. The finally block resets the cursor and
				// closes the alert in interactive mode on every exit.
				AdxAdmin admn = new AdxAdmin(srv.getHostName(), srv.getPort(), srv.getUser(), srv.getPwd(), _pConfig);

				/**
				 *		Load sols list, compare with new
				 */
				CAdxSolutionList cSolListCheck = null;
				// The host's current list is read first so that other solutions on the host
				// survive when the list is written back.
				string response = admn.getListSolution(out cSolListCheck);
				if (response != AdxServeur.CST_RESPONSE_OK)
				{
					admn.close();
					if (_pbConfirm)
					{
						Cursor.Current = Cursors.Default;
						MessageBox.Show(this._textHelper.getText("errCanGetListSolution") + "\n" + response, this._textHelper.getText("msgSaveSolution"), MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
					return false;
				}
				// SaveSolutionXmlAndJson gets the solution and _pConfig and must report
				// CST_RESPONSE_OK before the list entry is touched. Any other reply closes the
				// admin connection and returns false.
				response = this.SaveSolutionXmlAndJson(_padxSolution, _pConfig);
				if (response != AdxServeur.CST_RESPONSE_OK)
				{
					admn.close();
					if (_pbConfirm)
					{
						Cursor.Current = Cursors.Default;
						MessageBox.Show(this._textHelper.getText("errSaveSolution") + "\n" + response, this._textHelper.getText("titNewSolution"), MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
					return false;
				}
				// The solution files are written before the host list, so a failed list update
				// leaves the new files without an entry in the list.
				if (cSolListCheck.Contains(_padxSolution.Name))
					cSolListCheck[_padxSolution.Name] = _padxSolution;
				else
					cSolListCheck.Add(_padxSolution.Name, _padxSolution);

				// The whole list, with this solution added or replaced under its name, is written
				// back in one call.
				response = admn.setListSolution(cSolListCheck);
				if (response != AdxServeur.CST_RESPONSE_OK)
				{
					admn.close();
					if (_pbConfirm)
					{
						Cursor.Current = Cursors.Default;
						MessageBox.Show(this._textHelper.getText("errSaveSolutionList") + "\n" + response, this._textHelper.getText("titNewSolution"), MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
					return false;
				}

				// Each failure return above closes the admin connection itself, so only the
				// success path reaches this close.
				admn.close();
			}
			catch (Exception e)
			{
				if (_pbConfirm)
				{
					this._moduleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
					Cursor.Current = Cursors.Default;
					MessageBox.Show(this._textHelper.getText("errSaveSolution") + "\n" + e.Message, this._textHelper.getText("titNewSolution"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
				return false;
			}
			finally{
				// In interactive mode this runs on every exit, including after the catch block has
				// already closed the alert, so the alert can be closed once or twice.
				if (_pbConfirm)
				{
					Cursor.Current = Cursors.Default;
					this._moduleSolution.ModuleScopePane.Console.FastDialog.closeAlert();
				}
			}
			return true;
		}

		/// <summary>
		///		Read Folder list and put them in ListView
		/// </summary>
		public bool ChargeFoldersListInListView(XmlDocument pxmlFolder, ListView pListView, Config pConfig)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[pxmlFolder=\"" + pxmlFolder + "\"]");
			try
			{
				// Only FOLDER elements under /INFOFOLDERS/ACTUAL are read, the shape
				// ChargeFoldersListV130 builds. New items are appended, and items already in the
				// list view are kept.
				XmlNodeList nodeList = pxmlFolder.SelectNodes("/INFOFOLDERS/ACTUAL/FOLDER");
				if (nodeList.Count > 0)
				{
					foreach (XmlNode node in nodeList)
					{
						// Every folder node must carry ID, VERSION, RELEASE, PATCH, UPDATE and
						// LANGS, or this method logs the error and returns false.
						string strId = node.Attributes["ID"].InnerText;
						string strOrigine = "";
						string strVersion = node.SelectSingleNode("./VERSION").InnerText;
						string strRelease = node.SelectSingleNode("./RELEASE").InnerText;
						string strPatch = node.SelectSingleNode("./PATCH").InnerText;
						string strUpdate = node.SelectSingleNode("./UPDATE").InnerText;
						string strLangs = node.SelectSingleNode("./LANGS").InnerText;
						int imageindex = 0;
						XmlNode tmpNode = node.SelectSingleNode("./ORIGINE");
						// Folders with an ORIGINE node use image index 1, and all others use index
						// 0.
						if (tmpNode != null)
						{
							strOrigine = node.SelectSingleNode("./ORIGINE").InnerText;
							imageindex = 1;
						}
						// The seven cells follow the list view's column order: ID, ORIGINE,
						// VERSION, RELEASE, PATCH, UPDATE and LANGS. A folder without an ORIGINE
						// node gets an empty second cell.
						ListViewItem updItem =
								new ListViewItem(new string[] {
													 strId,
													 strOrigine,
													 strVersion,
													 strRelease,
													 strPatch,
													 strUpdate,
													 strLangs
												 }, imageindex);
						pListView.Items.Add(updItem);
					}
					// Sort runs once after all items are added, so the order follows the list
					// view's own sort settings.
					pListView.Sort();
				}
				else
				{
					// With no FOLDER nodes a single placeholder item carrying the localized
					// lblNoFolders text is added, with only its first cell filled, and the method
					// still returns true.
					ListViewItem updItem = new ListViewItem(RessourceHelper.getText(pConfig).getText("lblNoFolders"));
					pListView.Items.Add(updItem);
				}
			}
			catch (Exception e)
			{
				// Items added before the failing node stay in the list view.
				this._cfgConfig.MODULETRACE.error(e);
				return false;
			}
			return true;
		}

		/// <summary>
		///		Read Folders informations from AdxSadfsq than @see AdxAdmin
		///		For version 130.*
		/// </summary>
		public XmlDocument ChargeFoldersListV130(IAdxSolution psolAdx, Config pcfgConfig)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[psolAdx=\"" + psolAdx + "\"]");

			// doc stays null unless a volume listing succeeds. Null is returned when the
			// application component is IDLE, the host cannot be loaded, the connection or the
			// adxvolumes read fails, the listing command fails, or every volume line is skipped.
			XmlDocument doc = null;
			IAdxComponent compAppli = psolAdx.ComponentApplication;
			IText text = RessourceHelper.getText(pcfgConfig);
			// Folders are only looked up for an application component whose status is not IDLE.
			if (compAppli.Status != CAdxComponentStatus.IDLE)
			{
				this._moduleSolutionScopePane.Console.StatusText = text.getText("msgLoadFolders");
				// The host is the application component's server, not the solution's host.
				Serveur srvAppli = ServeurProvider.getServeur(compAppli.ServerName, this._cfgConfig);

				if (this.chargeServeur(srvAppli, this._cfgConfig))
				{
					this._moduleSolutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, text.getText("msgLoadFolders"));

					// The SadFsqV130 client is connected first, and PlateForm and StrAdxDir are
					// read to build the adxvolumes path only after a successful connect.
					SadFsqV130 sadfsq = new SadFsqV130(srvAppli, this._cfgConfig);
					string response = sadfsq.connect();
					if (response == AdxServeur.CST_RESPONSE_OK)
					{
						string path = "";
						string strAdxVolume = "";
						if (sadfsq.PlateForm == ConfigCST.CST_UNIX)
							path = sadfsq.StrAdxDir + "/" + "adxvolumes";
						else
							path = sadfsq.StrAdxDir + "\\" + "adxvolumes";
						// adxvolumes is read as text in ISO-8859-1 into strAdxVolume, which the
						// loop below walks line by line.
						response = sadfsq.readFile(path, out strAdxVolume, AdxServeur.ENCODING_ISO_8859_1);
						if (response == AdxServeur.CST_RESPONSE_OK)
						{
							XmlDocument docInfoFolder = new XmlDocument();
							// Each kept folder is appended under ACTUAL, the first child of the
							// root, so the result matches what ChargeFoldersListInListView reads.
							docInfoFolder.LoadXml("<INFOFOLDERS><ACTUAL/></INFOFOLDERS>");
							System.IO.StringReader sr = new System.IO.StringReader(strAdxVolume);
							// ReadLine discards the first line. The loop then reads lines until
							// Peek reports no more characters.
							sr.ReadLine();
							while (sr.Peek() > 0)
							{
								// The alert is shown again for each line read.
								this._moduleSolutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, text.getText("msgLoadFolders"));

								string s1 = sr.ReadLine();
								// The first line of adxvolumes is skipped, as are comments and
								// lines starting with "0". The volume path starts at the third
								// character.
								if (s1.Trim().StartsWith("#") || s1.Trim().StartsWith("0")) continue;
								string tmpDir = s1.Substring(2);
								string strCommand;
								if (sadfsq.PlateForm == ConfigCST.CST_UNIX)
									strCommand = "ls -1 '" + tmpDir.Replace("'", "'\\''") + "'/*/APL.ini";
								else
									strCommand = "dir /s /b \"" + tmpDir + "\\APL.ini\"";
								// The listing may be slow, so the long timeout is set for runCmd
								// alone and the default is restored right after.
								sadfsq.setLongTimeout();
								string strCmdResult;
								string strCmdErr;
								response = sadfsq.runCmd(strCommand, out strCmdResult, out strCmdErr);
								sadfsq.setDefaultTimeout();

								// Any text on the error stream counts as a failure, even with an
								// OK response. The alert is closed, the error is shown and null is
								// returned at once.
								if (response != AdxServeur.CST_RESPONSE_OK || strCmdErr != "")
								{
									this._moduleSolutionScopePane.Console.FastDialog.closeAlert();
									MessageBox.Show(this._textHelper.getText("errLoadFolders") + "\r\n" + response + "\r\n" + strCmdErr, this._textHelper.getText("msgLoadFoldersImp"), MessageBoxButtons.OK, MessageBoxIcon.Error);
									return null;
								}
								else
								{
									// Each output line is one full path to an APL.ini file under
									// tmpDir.
									System.IO.StringReader sr2 = new System.IO.StringReader(strCmdResult);
									while (sr2.Peek() > 0)
									{
										string s2 = sr2.ReadLine();
										// Strips the volume directory, the separator and the
										// 8-character "\APL.ini" suffix, which is the same length
										// as "/APL.ini". For example, "/vol/SEED/APL.ini" gives
										// "SEED".
										string strFolder = s2.Substring(tmpDir.Length + 1, s2.Length - tmpDir.Length - 1 - "\\APL.ini".Length);
										// Only single-level, all upper-case names count as data
										// folders. The listed reserved names are left out.
										if (!strFolder.Contains("/") && !strFolder.Contains("\\") && strFolder.ToUpper() == strFolder && strFolder.ToUpper() != "GX" && strFolder.ToUpper() != "X3" && strFolder.ToUpper() != "PAYE" && strFolder.ToUpper() != "ABELX3")
										{
											// FIL and PARAM.ini are looked for inside the
											// candidate folder, joined with the host platform's
											// separator.
											string pathFilFile = null;
											string pathFilPath = null;
											if (sadfsq.PlateForm == ConfigCST.CST_UNIX)
											{
												pathFilFile = tmpDir + "/" + strFolder + "/FIL";
												pathFilPath = tmpDir + "/" + strFolder + "/PARAM.ini";
											}
											else
											{
												pathFilFile = tmpDir + "\\" + strFolder + "\\FIL";
												pathFilPath = tmpDir + "\\" + strFolder + "\\PARAM.ini";
											}
											string checkFil = sadfsq.isFileExist(pathFilFile);
											string checkFilPath = sadfsq.isFileExist(pathFilPath);
											// Only folders holding FIL are added. APL.ini alone is
											// not enough.
											if (checkFil == AdxServeur.CST_RESPONSE_OK)
											{
												XmlDocument docNewFolder = new XmlDocument();
												// A folder with PARAM.ini gets a MOTH1 attribute.
												// One without it is treated as historical and gets
												// HIST="1" and an ORIGINE node.
												if (checkFilPath == AdxServeur.CST_RESPONSE_OK)
													docNewFolder.LoadXml("<FOLDER ID=\"" + strFolder + "\" MOTH1=\"\"><IAD/><VERSION/><RELEASE/><PATCH/><UPDATE/><LANGS/></FOLDER>");
												else
													docNewFolder.LoadXml("<FOLDER ID=\"" + strFolder + "\" HIST=\"1\"><IAD/><ORIGINE/><VERSION/><RELEASE/><PATCH/><UPDATE/><LANGS/></FOLDER>");
												// ImportNode copies the element into docInfoFolder.
												// The copy is needed because docNewFolder is a
												// separate document and its nodes cannot be appended
												// directly.
												docInfoFolder.DocumentElement.FirstChild.AppendChild(docInfoFolder.ImportNode(docNewFolder.DocumentElement, true));
											}
										}
									}
									doc = docInfoFolder;
									// Only the first volume line that is used is scanned, because
									// the loop stops after it.
									break;
								}
							}
						}
						else
						{
							this._moduleSolutionScopePane.Console.FastDialog.closeAlert();
							sadfsq.close();
							MessageBox.Show(this._textHelper.getText("errLoadAdxVolume") + "\r\n" + response, this._textHelper.getText("msgLoadFolders"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						}
					}
					else
					{
						this._moduleSolutionScopePane.Console.FastDialog.closeAlert();
						this._moduleSolutionScopePane.Console.StatusText = text.getText("errLoadFolders");
						MessageBox.Show(text.getText("errConnectAdxAdmin") + "\r\n" + response, text.getText("msgLoadFolders"), MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
					// The alert is closed again after each branch, including branches that already
					// closed it.
					this._moduleSolutionScopePane.Console.FastDialog.closeAlert();
				}
			}
			return doc;
		}

		/// <summary>
		///		Read Folders informations from AdxAdmin
		/// </summary>
		public XmlDocument ChargeFoldersListFromAdxAdmin(IAdxSolution psolAdx, Config pcfgConfig)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[psolAdx=\"" + psolAdx + "\"]");
			// The solution is reloaded from its host first, so the application component and its
			// path reflect the host's solution.xml. If the reload fails, null is returned without
			// any folder access.
			if (!this.loadSolution(psolAdx))
				return null;

			XmlDocument doc = null;
			IAdxComponent compAppli = psolAdx.ComponentApplication;
			IText text = RessourceHelper.getText(pcfgConfig);
			// As in ChargeFoldersListV130, an IDLE application component returns null without
			// contacting its host.
			if (compAppli.Status != CAdxComponentStatus.IDLE)
			{
				this._moduleSolutionScopePane.Console.StatusText = text.getText("msgLoadFolders");
				Serveur srvAppli = ServeurProvider.getServeur(compAppli.ServerName, this._cfgConfig);

				if (this.chargeServeur(srvAppli, this._cfgConfig))
				{
					this._moduleSolutionScopePane.Console.FastDialog.alert(IConsoleAlertIcon.Info, text.getText("msgLoadFolders"));

					SadFsq sadfsq = new SadFsq(srvAppli, this._cfgConfig);
					string response = sadfsq.connect();
					if (response == AdxServeur.CST_RESPONSE_OK)
					{
						string path = "";
						// FOLDERS.xml is read from the directory stored under
						// component.application.path in the component's dictionary, joined with
						// the host platform's separator.
						string strPath = compAppli.dictionnaryGet("component.application.path");
						if (sadfsq.PlateForm == ConfigCST.CST_UNIX)
							path = strPath + ConfigCST.CST_UNIX_SEP + "FOLDERS.xml";
						else
							path = strPath + ConfigCST.CST_WIN32_SEP + "FOLDERS.xml";
						byte[] byteFileContent = null;
						// The file comes back as bytes, and the SadFsq connection is closed before
						// parsing.
						response = sadfsq.getFile(path, out byteFileContent);
						sadfsq.close();
						if (response == AdxServeur.CST_RESPONSE_OK)
						{
							try
							{
								// doc is created before Load, so when Load throws the method shows
								// errLoadFolders and returns this empty document rather than null.
								doc = new XmlDocument();
								doc.XmlResolver = null;
								doc.Load(new MemoryStream(byteFileContent));
							}
							catch (Exception e)
							{
								this._cfgConfig.MODULETRACE.error(e);
								this._moduleSolutionScopePane.Console.FastDialog.closeAlert();
								this._moduleSolutionScopePane.Console.StatusText = text.getText("errLoadFolders");
								MessageBox.Show(text.getText("errLoadFolders"), text.getText("msgLoadFolders"), MessageBoxButtons.OK, MessageBoxIcon.Error);
							}
						}
						else
						{
							this._moduleSolutionScopePane.Console.FastDialog.closeAlert();
							this._moduleSolutionScopePane.Console.StatusText = text.getText("errLoadFolders");
							MessageBox.Show(text.getText("errGetFolders") + "\r\n" + response, text.getText("msgLoadFolders"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						}
					}
					else
					{
						this._moduleSolutionScopePane.Console.FastDialog.closeAlert();
						this._moduleSolutionScopePane.Console.StatusText = text.getText("errLoadFolders");
						MessageBox.Show(text.getText("errConnectAdxAdmin"), text.getText("msgLoadFolders"), MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
					// Closed again after each branch, whether or not that branch already closed
					// it.
					this._moduleSolutionScopePane.Console.FastDialog.closeAlert();
				}
			}
			return doc;
		}

		/// <summary>
		///		Update menu and toolbar button after on layout change
		/// </summary>
		public void updateModuleMenuAndToolBar(SolutionScreenType pScreenType)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[pScreenType=\"" + pScreenType + "\"]");

			// All toolbar buttons are released first. After the switch exactly one is pushed for
			// the five listed screen types, and none for any other value.
			IToolBarButton[] tbButtons = this._moduleSolution.ModuleToolBar;
			foreach (IToolBarButton bt in tbButtons)
				bt.Pushed = false;

			// This loop resets Checked on the top-level menu entries. The switch then checks one
			// child of the first entry.
			IMenuEntry[] meMenuEntry = this._moduleSolution.ModuleMenu;
			foreach (IMenuEntry me in meMenuEntry)
				me.Checked = false;

			switch (pScreenType)
			{
				case SolutionScreenType.SOLUTION:
					// These indexes follow the fixed order of the module toolbar and the first
					// menu. LINKED uses index 7 and SCRIPTS uses index 6.
					tbButtons[4].Pushed = true;
					meMenuEntry[0].Childs[4].Checked = true;
					break;
				case SolutionScreenType.RUNTIMES:
					tbButtons[5].Pushed = true;
					meMenuEntry[0].Childs[5].Checked = true;
					break;
				case SolutionScreenType.LINKED:
					tbButtons[7].Pushed = true;
					meMenuEntry[0].Childs[7].Checked = true;
					break;
				case SolutionScreenType.SCRIPTS:
					tbButtons[6].Pushed = true;
					meMenuEntry[0].Childs[6].Checked = true;
					break;
				case SolutionScreenType.FOLDERS:
					tbButtons[8].Pushed = true;
					meMenuEntry[0].Childs[8].Checked = true;
					break;
			}

			// The edited arrays are assigned back through the module's setters.
			this._moduleSolution.ModuleToolBar = tbButtons;
			this._moduleSolution.ModuleMenu = meMenuEntry;
		}


		/// <summary>
		/// Each load*ResultPane method follows the same order: unloadModulePanel must succeed, then
		/// the scope pane must load the solution, and only then is the new panel set. The
		/// &amp;&amp; operator stops at the first false, so a refused solution load leaves the old
		/// panel unloaded and no new one set.
		/// </summary>
		public void loadSolutionResultPane(IAdxSolution padxSol)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[padxSol=\"" + padxSol + "\"]");

			if (this._console.unloadModulePanel() &&
				this._moduleSolutionScopePane.loadSolution(padxSol))
				this._console.setModulePanel(new SolutionMainPanel(this._moduleSolution, padxSol, this._cfgConfig));
		}

		/// <summary>
		/// Same sequence, ending with the runtimes panel for this solution.
		/// </summary>
		public void loadRuntimesResultPane(IAdxSolution padxSol)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[padxSol=\"" + padxSol + "\"]");

			if (this._console.unloadModulePanel() &&
				this._moduleSolutionScopePane.loadSolution(padxSol))
				this._console.setModulePanel(new SolutionRuntimesPanel(this._moduleSolution, padxSol, this._cfgConfig));
		}

		/// <summary>
		/// Same sequence, ending with the linked servers panel built from the module, the solution
		/// and this controller's configuration.
		/// </summary>
		public void loadLinkedResultPane(IAdxSolution padxSol)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[padxSol=\"" + padxSol + "\"]");

			if (this._console.unloadModulePanel() &&
				this._moduleSolutionScopePane.loadSolution(padxSol))
				this._console.setModulePanel(new SolutionLinkedServersPanel(this._moduleSolution, padxSol, this._cfgConfig));
		}

		/// <summary>
		/// Same sequence, ending with the SQL scripts panel.
		/// </summary>
		public void loadScriptsResultPane(IAdxSolution padxSol)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[padxSol=\"" + padxSol + "\"]");

			if (this._console.unloadModulePanel() &&
				this._moduleSolutionScopePane.loadSolution(padxSol))
				this._console.setModulePanel(new SolutionSqlScriptsPanel(this._moduleSolution, padxSol, this._cfgConfig));
		}

		/// <summary>
		/// Same sequence, ending with the folders panel, which takes the same module, solution and
		/// configuration.
		/// </summary>
		public void loadFoldersResultPane(IAdxSolution padxSol)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[padxSol=\"" + padxSol + "\"]");

			if (this._console.unloadModulePanel() &&
				this._moduleSolutionScopePane.loadSolution(padxSol))
				this._console.setModulePanel(new SolutionFoldersPanel(this._moduleSolution, padxSol, this._cfgConfig));
		}

		/// <summary>
		/// Same sequence, ending with the properties panel.
		/// </summary>
		public void loadPropertiesResultPane(IAdxSolution padxSol)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[padxSol=\"" + padxSol + "\"]");

			if (this._console.unloadModulePanel() &&
				this._moduleSolutionScopePane.loadSolution(padxSol))
				this._console.setModulePanel(new SolutionPropertiesPanel(this._moduleSolution, padxSol, this._cfgConfig));
		}

		public void loadSolEditorResultPane(IAdxSolution padxSol)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[padxSol=\"" + padxSol + "\"]");

			if (this._console.unloadModulePanel() &&
				this._moduleSolutionScopePane.loadSolution(padxSol))
			{
				// The editor opens solution.xml on the solution's own host, taken from Server.
				Serveur srv = ServeurProvider.getServeur(padxSol.Server, this._cfgConfig);
				string path = padxSol.ConfigPath;
				// The separator is taken from the platform stored on the application component,
				// not from the solution host.
				if (padxSol.ComponentApplication.dictionnaryGet("component.application.platform") == ConfigCST.CST_UNIX)
					path += "/" + "solution.xml";
				else
					path += "\\" + "solution.xml";
				// If chargeServeur fails here, the old panel is already unloaded and no editor is
				// set.
				if (this.chargeServeur(srv, this._cfgConfig))
					this._console.setModulePanel(new FileEditorPanel(this._moduleSolution, path, srv, this._cfgConfig));
			}
		}

		/// <summary>
		/// Create XmlDocument with dictionnary properties
		/// </summary>
		public XmlDocument getXmlValueFromComponent(IAdxComponent pComponent)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[pComponent=\"" + pComponent + "\"]");


			// Set only after the whole dictionary has been merged. Every failure leaves through an
			// exception instead of a null return.
			XmlDocument xmlComponentValues = null;

			/**
			 *		Get dictionnary file name
			 */
			string strDictionnaryFilename = "";
			if(log.IsDebugEnabled) log.Debug("Determining dictionnary file name for component [" + pComponent.Family + "," + pComponent.Type + "]");
			// The file name depends on Family and, for RUNTIME and DATABASE, on Type. An unknown
			// family or type throws ArgumentException with errLoadDict before any file is touched
			// and outside the try that wraps later errors.
			switch (pComponent.Family)
			{
				case "APPLICATION":
					// A configured file name wins. When getValue returns null, the matching
					// default constant is used, and a warning is logged and traced.
					strDictionnaryFilename = this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(SolutionCST.CST_MODULE_DICTIONARY_APPLICATION_KEY));
					if (strDictionnaryFilename == null)
					{
						if(log.IsWarnEnabled) log.Warn("Using default dictionnary file name for component [" + pComponent.Family + "," + pComponent.Type + "]");
						this._traceHelper.info(this._textHelper.getText("Utilisation du nom de fichier par défaut pour le composant") + "[" + pComponent.Family + "," + pComponent.Type + "]");
						strDictionnaryFilename = SolutionCST.CST_DEFAULT_DICTIONARY_APPLICATION_FILE;
					}
					break;
				case "RUNTIME":
					switch (pComponent.Type)
					{
						case "MAIN":
							strDictionnaryFilename = this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(SolutionCST.CST_MODULE_DICTIONARY_RUNTIME_MAIN_KEY));
							if (strDictionnaryFilename == null)
							{
								if(log.IsWarnEnabled) log.Warn("Using default dictionnary file name for component [" + pComponent.Family + "," + pComponent.Type + "]");
								this._traceHelper.info(this._textHelper.getText("Utilisation du nom de fichier par défaut pour le composant") + "[" + pComponent.Family + "," + pComponent.Type + "]");
								strDictionnaryFilename = SolutionCST.CST_DEFAULT_DICTIONARY_RUNTIME_MAIN_FILE;
							}
							break;
						case "FULL":
							strDictionnaryFilename = this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(SolutionCST.CST_MODULE_DICTIONARY_RUNTIME_FULL_KEY));
							if (strDictionnaryFilename == null)
							{
								if(log.IsWarnEnabled) log.Warn("Using default dictionnary file name for component [" + pComponent.Family + "," + pComponent.Type + "]");
								this._traceHelper.info(this._textHelper.getText("Utilisation du nom de fichier par défaut pour le composant") + "[" + pComponent.Family + "," + pComponent.Type + "]");
								strDictionnaryFilename = SolutionCST.CST_DEFAULT_DICTIONARY_RUNTIME_FULL_FILE;
							}
							break;
						case "TEST":
							strDictionnaryFilename = this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(SolutionCST.CST_MODULE_DICTIONARY_RUNTIME_TEST_KEY));
							if (strDictionnaryFilename == null)
							{
								if(log.IsWarnEnabled) log.Warn("Using default dictionnary file name for component [" + pComponent.Family + "," + pComponent.Type + "]");
								this._traceHelper.info(this._textHelper.getText("Utilisation du nom de fichier par défaut pour le composant") + "[" + pComponent.Family + "," + pComponent.Type + "]");
								strDictionnaryFilename = SolutionCST.CST_DEFAULT_DICTIONARY_RUNTIME_TEST_FILE;
							}
							break;
						default:
							throw new ArgumentException(this._textHelper.getText("errLoadDict"));
					}
					break;
				case "DATABASE":
					switch (pComponent.Type)
					{
						case "ORACLE":
							// The ORACLE case reads the SQLSERVER configuration key, and only its
							// fallback file name is Oracle specific.
							strDictionnaryFilename = this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(SolutionCST.CST_MODULE_DICTIONARY_SQLSERVER_KEY));
							if (strDictionnaryFilename == null)
							{
								if(log.IsWarnEnabled) log.Warn("Using default dictionnary file name for component [" + pComponent.Family + "," + pComponent.Type + "]");
								this._traceHelper.info(this._textHelper.getText("Utilisation du nom de fichier par défaut pour le composant") + "[" + pComponent.Family + "," + pComponent.Type + "]");
								strDictionnaryFilename = SolutionCST.CST_DEFAULT_DICTIONARY_ORACLE_FILE;
							}
							break;
						case "SQLSERVER":
							strDictionnaryFilename = this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(SolutionCST.CST_MODULE_DICTIONARY_SQLSERVER_KEY));
							if (strDictionnaryFilename == null)
							{
								if(log.IsWarnEnabled) log.Warn("Using default dictionnary file name for component [" + pComponent.Family + "," + pComponent.Type + "]");
								this._traceHelper.info(this._textHelper.getText("Utilisation du nom de fichier par défaut pour le composant") + "[" + pComponent.Family + "," + pComponent.Type + "]");
								strDictionnaryFilename = SolutionCST.CST_DEFAULT_DICTIONARY_SQLSERVER_FILE;
							}
							break;
						default:
							throw new ArgumentException(this._textHelper.getText("errLoadDict"));
					}
					break;
				default:
					throw new ArgumentException(this._textHelper.getText("errLoadDict"));
			}

			/**
			 *		Get dictionnary directory
			 */
			string strDictionnaryDirectory = "";
			if(log.IsInfoEnabled) log.Debug("Determining dictionnary directory name for component [" + pComponent.Family + "," + pComponent.Type + "]");
			// The directory comes from configuration when its key exists, and otherwise from the
			// default resources directory joined with the default dictionary folder name.
			if(this._cfgConfig.containsKey(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_DICTIONARY_DIRECTORY_KEY)))
				strDictionnaryDirectory = this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(ConfigCST.CST_MODULE_RESOURCES_DICTIONARY_DIRECTORY_KEY));
			else
			{
				strDictionnaryDirectory = RessourceHelper.getDefaultResourcesDirectory() + Config.PLATFORMSEP + ConfigCST.CST_DEFAULT_DICTIONARY_DIRECTORY;
				this._traceHelper.debug(String.Format(this._textHelper.getText("Dictionary resource directory not configured, using default \"{0}\""), strDictionnaryDirectory));
				if(log.IsWarnEnabled) log.Warn(String.Format("Dictionary resource directory not configured, using default \"{0}\"", strDictionnaryDirectory));
			}

			string strDictionnaryFullFilename = strDictionnaryDirectory + Config.PLATFORMSEP + strDictionnaryFilename;
			// A missing file is traced, logged and thrown as ApplicationException before the try,
			// so it is not wrapped a second time.
			if (!File.Exists(strDictionnaryFullFilename))
			{
				this._traceHelper.error(String.Format(this._textHelper.getText("Dictionary file \"{0}\" does not exist !"), strDictionnaryFullFilename));
				if(log.IsErrorEnabled) log.Error(String.Format("Dictionary file \"{0}\" does not exist !", strDictionnaryFullFilename));
				throw new ApplicationException(this._textHelper.getText("errLoadDict") + "[" + strDictionnaryFullFilename + "]");
			}
			if(log.IsInfoEnabled) log.Info("Checking dictionnary file " + strDictionnaryFullFilename + " existance for component success [" + pComponent.Family + "," + pComponent.Type + "]");
			XmlDocument xmldocDic = new XmlDocument();
			try
			{
				if(log.IsInfoEnabled) log.Info("Loading dictionnary file " + strDictionnaryFullFilename + " for component [" + pComponent.Family + "," + pComponent.Type + "]");
				// From here any exception, including ones thrown on purpose below, is caught and
				// rethrown as ApplicationException with errLoadDict, the file name and the
				// original as inner exception.
				xmldocDic.Load(strDictionnaryFullFilename);

				// cmpToCheck supplies the current values that go into strValue, while pComponent
				// supplies the values taken from the solution file.
				IAdxComponent cmpToCheck = null;
				bool unknow = false;
				// loadAdxInstall fills instComponents for the component's host. Before that,
				// manualconf on a DATABASE component is set to False when it is absent or when its
				// trimmed value is neither True nor False in any case: " yes " becomes False,
				// while "TRUE" is left as is.
				CAdxInstall instComponents = null;

				// Bypass because XML Parser unable to read wrong char in XML in repository
				if (pComponent.Family == "DATABASE" && !pComponent.dictionnaryContainsKey("component.database.manualconf"))
					pComponent.dictionnaryAdd("component.database.manualconf", Boolean.FalseString);
				else if (pComponent.Family == "DATABASE" && string.Compare(pComponent.dictionnaryGet("component.database.manualconf").Trim(), Boolean.TrueString, true) != 0 && string.Compare(pComponent.dictionnaryGet("component.database.manualconf").Trim(), Boolean.FalseString, true) != 0)
					pComponent.dictionnarySet("component.database.manualconf", Boolean.FalseString);
				// Bypass because XML Parser unable to read wrong char in XML in repository

				if (!pComponent.dictionnaryContainsKey("component.database.manualconf") || String.Compare(pComponent.dictionnaryGet("component.database.manualconf"), Boolean.TrueString, true) != 0)
				{
					// Unless the database is configured by hand, values are compared against the
					// component with the same name, family and type in the host install. If none
					// is found, the component is compared with itself and marked unknown.
					if (this.loadAdxInstall(out instComponents, ServeurProvider.getServeur(pComponent.ServerName, this._cfgConfig)))
					{
						// The first install entry with the same name, family and type is used.
						foreach (IAdxComponent comp in instComponents.Components)
						{
							if ((comp.Name == pComponent.Name) && (comp.Family == pComponent.Family) && (comp.Type == pComponent.Type))
							{
								cmpToCheck = comp;
								break;
							}
						}
					}
					if (cmpToCheck == null)
					{
						unknow = true;
						cmpToCheck = pComponent;
					}
				}
				else
					cmpToCheck = pComponent;

				// Bypass because XML Parser unable to read wrong char in XML in repository
				if (cmpToCheck.Family == "DATABASE" && !cmpToCheck.dictionnaryContainsKey("component.database.manualconf"))
					cmpToCheck.dictionnaryAdd("component.database.manualconf", Boolean.FalseString);
				else if (cmpToCheck.Family == "DATABASE" && string.Compare(cmpToCheck.dictionnaryGet("component.database.manualconf").Trim(), Boolean.TrueString, true) != 0 && string.Compare(cmpToCheck.dictionnaryGet("component.database.manualconf").Trim(), Boolean.FalseString, true) != 0)
					cmpToCheck.dictionnarySet("component.database.manualconf", Boolean.FalseString);
				// Bypass because XML Parser unable to read wrong char in XML in repository


				XmlNodeList xmlParams = xmldocDic.SelectNodes("/repository/params/param");
				// These four children are computed by the console. Any copies already present in
				// the dictionary file are stripped first and then rebuilt from the component
				// values in the loop below.
				string[] arrDicKeyXmlNodes = { "value_current", "value_init", "changed", "updated" };

				// These parameters are unlocked only when the database is configured by hand.
				// Duplicate entries are harmless because only Contains is called on the list.
				ArrayList lstParamSQL = new ArrayList();
				// Both ora and sql parameter ids are listed. Only ids present in the loaded
				// dictionary ever reach the Contains check.
				lstParamSQL.Add("database.adonix.orasid");
				lstParamSQL.Add("database.software.orainternalpwd");
				lstParamSQL.Add("database.software.sqlsystempwd");
				lstParamSQL.Add("database.software.dbhome");
				lstParamSQL.Add("database.software.oraport");
				lstParamSQL.Add("database.adonix.oradirscr");
				lstParamSQL.Add("database.adonix.oradirdat");
				lstParamSQL.Add("database.adonix.oradirsys");
				lstParamSQL.Add("database.adonix.oradirtmp");
				lstParamSQL.Add("database.adonix.oradirundo");
				lstParamSQL.Add("database.adonix.dbdirtra");
				lstParamSQL.Add("database.adonix.oradiridx");
				lstParamSQL.Add("database.adonix.oradirlog1");
				lstParamSQL.Add("database.adonix.oradirlog2");
				lstParamSQL.Add("database.adonix.oradirdmp");
				lstParamSQL.Add("database.adonix.orasizsys");
				lstParamSQL.Add("database.adonix.orasiztmp");
				lstParamSQL.Add("database.adonix.oranbprocess");
				lstParamSQL.Add("database.adonix.oranbfiles");
				lstParamSQL.Add("database.adonix.orasizundo");
				lstParamSQL.Add("database.adonix.oraundotimret");
				lstParamSQL.Add("database.software.sqlinternalpwd");
				lstParamSQL.Add("database.adonix.sqlinstance");
				lstParamSQL.Add("database.adonix.sqlbase");
				lstParamSQL.Add("database.software.dbhome");
				lstParamSQL.Add("database.adonix.sqldirdat");
				lstParamSQL.Add("database.adonix.sqlodbc");
				lstParamSQL.Add("database.adonix.sqldirscr");
				lstParamSQL.Add("database.adonix.dbdirtra");
				lstParamSQL.Add("database.adonix.sqldirlog");

				// Params are handled in document order. For each one, stale computed children are
				// stripped, lock and expert flags are adjusted, then the four computed children
				// are rebuilt.
				foreach (XmlNode xmlParamsNode in xmlParams)
				{
					// Every param needs an id attribute. Without it this line throws, and the
					// whole load fails with errLoadDict.
					string paramId = xmlParamsNode.Attributes["id"].Value;
					if (log.IsDebugEnabled)
					{
						log.Debug(String.Format("Checking unwanted value \"{1}\" in dictionary file \"{0}\" !", strDictionnaryFullFilename, xmlParamsNode.Name));
					}
					foreach (string arrDicKeyXmlNode in arrDicKeyXmlNodes)
					{
						XmlNode ToRemove = xmlParamsNode.SelectSingleNode("./" + arrDicKeyXmlNode);
						if (ToRemove != null)
						{
							if(log.IsErrorEnabled) log.Error(String.Format("Deleting unwanted value \"{1}\" in dictionary file \"{0}\"", strDictionnaryFullFilename, ToRemove.Name));
							if (this._cfgConfig.BDEBUG)
								this._traceHelper.error(String.Format(this._textHelper.getText("Noeud {0} non valide dans le fichier dictionnaire {1}"), ToRemove.Name, strDictionnaryFullFilename));
							// Per param, only the first child of each name is removed.
							xmlParamsNode.RemoveChild(ToRemove);
						}
					}

					// Only TEST runtimes can have forcedblink unlocked, and only through the
					// configuration switch set to ON or TRUE, compared without regard to case.
					if (cmpToCheck.Type == "TEST" && paramId == "runtime.odbc.forcedblink")
					{
						// Force UseDBLink
						string strForceUseDBLink = this._cfgConfig.getModuleParameter("config.{0}.configuration.runtime.forceusedblink");
						// The switch key is a module parameter name and only takes effect when it
						// is present in the configuration.
						if (this._cfgConfig.containsKey(strForceUseDBLink))
						{
							string val = this._cfgConfig.getValue(strForceUseDBLink).Trim().ToUpper();
							if(val == "ON" || val == "TRUE")
							{
								// The param must already have locked and initbyconsole children.
								// Otherwise SelectSingleNode returns null and the whole load
								// fails.
								xmlParamsNode.SelectSingleNode("./locked").InnerText = Boolean.FalseString;
								xmlParamsNode.SelectSingleNode("./initbyconsole").InnerText = Boolean.TrueString;
							}
						}
						// Force UseDBLink
					}
					if (cmpToCheck.Family == "RUNTIME" && paramId == "runtime.odbc.dbhome")
					{

						// When the runtime sits on another host than the database, the dbhome
						// parameter is always shown, not hidden as an expert setting.
						if (Serveur.getFullHostName(cmpToCheck.ServerName, this._cfgConfig) != Serveur.getFullHostName(pComponent.Solution.ComponentDatabase.ServerName, this._cfgConfig))
						{
							xmlParamsNode.SelectSingleNode("./expert").InnerText = Boolean.FalseString;
						}
						else if (pComponent.Version.StartsWith("V15") || pComponent.Version.StartsWith("15") || pComponent.Version.StartsWith("V5"))
						{
							// Reached only when runtime and database share a host and the
							// component version starts with V15, 15 or V5, such as V15R2 but not
							// 14.0. Only an ORACLE database goes further.
							if (pComponent.Solution.ComponentDatabase.Type == "ORACLE")
							{
								// This SadFsq connection goes to the runtime component's host.
								SadFsq sdfsq = new SadFsq(ServeurProvider.getServeur(pComponent.ServerName, this._cfgConfig), this._cfgConfig);
								string response = sdfsq.connect();
								// Only a CST_WIN64 host runs tnsping. Other platforms leave the
								// param unchanged.
								if (sdfsq.PlateForm == ConfigCST.CST_WIN64)
								{
									this._console.FastDialog.alert(IConsoleAlertIcon.Info, this._textHelper.getText("titGetDBVer"));
									string dbHome = pComponent.Solution.ComponentDatabase.dictionnaryGet("database.software.dbhome");
									if (dbHome != null && dbHome != "")
									{
										// tnsping.exe is taken from the bin folder under the
										// database component's dbhome. The tnspingExe variable is
										// reused as the out parameter, so after the call it holds
										// the command output rather than the path.
										string tnspingExe = dbHome + "\\bin\\tnsping.exe";
										string sErr;
										response = sdfsq.runDosCmd("\"" + tnspingExe + "\"", out tnspingExe, out sErr);
										if (response != AdxServeur.CST_RESPONSE_OK || sErr != "")
										{
											sdfsq.close();
											// The outer catch takes this exception and rethrows it
											// wrapped with errLoadDict.
											throw new ApplicationException(response + "\r\n" + sErr);
										}
										// A 64-bit Oracle client found by tnsping forces the
										// forcedblink parameter to true in every value node, and
										// in both component dictionaries.
										if (tnspingExe.IndexOf("64-bit") != -1)
										{
											xmlParamsNode.SelectSingleNode("./expert").InnerText = Boolean.FalseString;

											// On the forcedblink param, each of default,
											// valueinit, value_current and value_init is created
											// when absent and then set to "true".
											if (xmldocDic.SelectSingleNode("/repository/params/param[@id='runtime.odbc.forcedblink']/default") == null)
												xmldocDic.SelectSingleNode("/repository/params/param[@id='runtime.odbc.forcedblink']").AppendChild(xmldocDic.CreateElement("default"));
											xmldocDic.SelectSingleNode("/repository/params/param[@id='runtime.odbc.forcedblink']/default").InnerText = "true";

											if (xmldocDic.SelectSingleNode("/repository/params/param[@id='runtime.odbc.forcedblink']/valueinit") == null)
												xmldocDic.SelectSingleNode("/repository/params/param[@id='runtime.odbc.forcedblink']").AppendChild(xmldocDic.CreateElement("valueinit"));
											xmldocDic.SelectSingleNode("/repository/params/param[@id='runtime.odbc.forcedblink']/valueinit").InnerText = "true";

											if (xmldocDic.SelectSingleNode("/repository/params/param[@id='runtime.odbc.forcedblink']/value_current") == null)
												xmldocDic.SelectSingleNode("/repository/params/param[@id='runtime.odbc.forcedblink']").AppendChild(xmldocDic.CreateElement("value_current"));
											xmldocDic.SelectSingleNode("/repository/params/param[@id='runtime.odbc.forcedblink']/value_current").InnerText = "true";

											if (xmldocDic.SelectSingleNode("/repository/params/param[@id='runtime.odbc.forcedblink']/value_init") == null)
												xmldocDic.SelectSingleNode("/repository/params/param[@id='runtime.odbc.forcedblink']").AppendChild(xmldocDic.CreateElement("value_init"));
											xmldocDic.SelectSingleNode("/repository/params/param[@id='runtime.odbc.forcedblink']/value_init").InnerText = "true";

											// Setting both dictionaries keeps forcedblink true
											// whatever its position. A forcedblink param later in
											// the file has the nodes written above stripped and
											// rebuilt from these values, while one earlier in the
											// file keeps the nodes just written.
											pComponent.dictionnarySet("runtime.odbc.forcedblink", Boolean.TrueString);
											cmpToCheck.dictionnarySet("runtime.odbc.forcedblink", Boolean.TrueString);
										}
									}
								}
								// Closed whether or not tnsping ran.
								sdfsq.close();
							}
						}
					}
					// For DATABASE components manualconf was normalized above, so Boolean.Parse
					// sees True or False. With True, the params in lstParamSQL are unlocked.
					if (cmpToCheck.dictionnaryContainsKey("component.database.manualconf") && Boolean.Parse(cmpToCheck.dictionnaryGet("component.database.manualconf")) && lstParamSQL.Contains(paramId))
					{
						xmlParamsNode.SelectSingleNode("./locked").InnerText = Boolean.FalseString;
					}
					if(log.IsInfoEnabled) log.Debug(String.Format("Adding current value \"{1}\" in dictionary for component [" + pComponent.Family + "," + pComponent.Type + "]", strDictionnaryFullFilename, xmlParamsNode.Name));
					foreach (string arrDicKeyXmlNode in arrDicKeyXmlNodes)
					{
						XmlNode xmlDicXmlNode = null;
						// After the strip above, a node turns up here only when the file held more
						// than one child of that name. Otherwise a new one is created and appended
						// at the end.
						if (xmlParamsNode.SelectSingleNode("./" + arrDicKeyXmlNode) != null)
						{
							xmlDicXmlNode = xmlParamsNode.SelectSingleNode("./" + arrDicKeyXmlNode);
						}
						else
						{
							xmlDicXmlNode = xmldocDic.CreateElement(arrDicKeyXmlNode);
						}
						// strValueInFile is the solution file's value, read from pComponent.
						// strValue is the current value, read from cmpToCheck, which is pComponent
						// itself for hand-configured or unknown components.
						string strValueInFile = pComponent.dictionnaryGet(paramId);
						string strValue = cmpToCheck.dictionnaryGet(paramId);
						string strValueDefault = "";
						// name, family and type come from the component object's properties, so
						// they never show as changed or updated.
						if (paramId.EndsWith(".name"))
						{
							strValueInFile = pComponent.Name;
							strValue = strValueInFile;
						}
						if (paramId.EndsWith(".family"))
						{
							strValueInFile = pComponent.Family;
							strValue = strValueInFile;
						}
						if (paramId.EndsWith(".type"))
						{
							strValueInFile = pComponent.Type;
							strValue = strValueInFile;
						}
						if (paramId.EndsWith(".servername"))
						{
							// The server name always keeps the solution file value, so it never
							// shows as updated against the host install.
							strValue = strValueInFile;
						}
						// An empty manualconf becomes False in both values, matching the
						// normalization above.
						if (paramId.EndsWith(".manualconf"))
						{
							if (strValueInFile == null || strValueInFile == "")
								strValueInFile = Boolean.FalseString;
							strValue = strValueInFile;
						}
						// For a component the host install does not know, installstatus is forced
						// to "UNKNOW". In that case no default is read, so strValueDefault stays
						// empty for this parameter.
						if (paramId.EndsWith(".installstatus") && unknow != false)
						{
							strValueInFile = "UNKNOW";
							strValue = "UNKNOW";
						}
						else if (xmlParamsNode.SelectSingleNode("./default") != null)
							strValueDefault = xmlParamsNode.SelectSingleNode("./default").InnerText;
						else if (xmlParamsNode.SelectSingleNode("./valueinit") != null)
							strValueDefault = xmlParamsNode.SelectSingleNode("./valueinit").InnerText;
							
						// strValueDefault comes from default when present, else from valueinit.
						// For example, with strValue and strValueInFile both null and default
						// 1521, value_current becomes 1521, changed becomes True and updated stays
						// False.
						switch (arrDicKeyXmlNode)
						{
							case "value_current":
								if (strValue == "" || strValue == null)
								{
									// An empty current value falls back to the dictionary default
									// only when the file value is also empty. The same condition
									// marks the parameter as "changed" below, so the two switch
									// branches must stay in step.
									if (strValueInFile == strValue && strValueDefault != "")
									{
										xmlDicXmlNode.InnerText = strValueDefault;
										break;
									}
								}
								xmlDicXmlNode.InnerText = strValue;
								break;
							case "value_init":
								// value_init always takes the solution file's value, never the
								// default.
								xmlDicXmlNode.InnerText = strValueInFile;
								break;
							case "changed":
								if (strValue == "" || strValue == null)
								{
									if (strValueInFile == strValue && strValueDefault != "")
									{
										xmlDicXmlNode.InnerText = Boolean.TrueString;
										break;
									}
								}
								xmlDicXmlNode.InnerText = Boolean.FalseString;
								break;
							case "updated":
								// "updated" compares the value stored in the solution file with
								// the value read from the host install. With file "8080" and host
								// "8090" it becomes True, and with both null it stays False.
								if (strValueInFile == strValue)
									xmlDicXmlNode.InnerText = Boolean.FalseString;
								else
									xmlDicXmlNode.InnerText = Boolean.TrueString;
								break;
						}
						// Only nodes created in this pass are appended. Nodes found by
						// SelectSingleNode are already in the tree.
						if (xmlParamsNode.SelectSingleNode("./" + arrDicKeyXmlNode) == null)
							xmlParamsNode.AppendChild(xmlDicXmlNode);
					}
				}
				// The loaded dictionary document itself is returned, edited in place. Nothing is
				// written back to the dictionary file.
				xmlComponentValues = xmldocDic;
			}
			catch (Exception e)
			{
				// The trace gets errLoadDict formatted with the file name, and the rethrown
				// exception keeps e as its inner exception.
				this._traceHelper.error(String.Format(this._textHelper.getText("errLoadDict"), strDictionnaryFullFilename));
				if(log.IsErrorEnabled) log.Error("Error loading dictionary file \"" + strDictionnaryFullFilename + "\" !", e);
				throw new ApplicationException(this._textHelper.getText("errLoadDict") + "[" + strDictionnaryFullFilename + "]", e);
			}
			return xmlComponentValues;
		}

		/// <summary>
		/// Create a AdxComponent with dictionnary properties
		/// </summary>
		public IAdxComponent getComponentFromXmlValue(XmlDocument pxmldoc)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[pxmldoc=\"" + pxmldoc + "\"]");

			XmlDocument xmldoc = new XmlDocument();
			// The root carries name, family and type attributes. type stays UNKNOW, and name and
			// family are filled from a component.*.name param.
			xmldoc.LoadXml("<module name=\"\" type=\"UNKNOW\" family=\"\"/>");
			// Expects the /repository/params/param shape produced by getXmlValueFromComponent.
			XmlNodeList xmlRessourceParams = pxmldoc.SelectNodes("/repository/params/param");
			foreach (XmlNode xmlRessourceParam in xmlRessourceParams)
			{
				// Each parameter id becomes an element name, so ids must be valid XML names. The
				// parameter must also carry a value_current child, or this throws.
				XmlNode N2 = xmldoc.CreateElement(xmlRessourceParam.Attributes["id"].InnerText);
				xmldoc.DocumentElement.AppendChild(N2);
				// Only value_current is copied. value_init, changed and updated do not reach the
				// component.
				N2.InnerText = xmlRessourceParam.SelectSingleNode("./value_current").InnerText;
				// The family comes from the second segment of the component.*.name id. For
				// example, "component.application.name" gives family "APPLICATION".
				if (xmlRessourceParam.Attributes["id"].InnerText.StartsWith("component.") && xmlRessourceParam.Attributes["id"].InnerText.EndsWith(".name"))
				{
					// If several params match component.*.name, the last one in document order
					// sets name and family.
					xmldoc.DocumentElement.Attributes["name"].InnerText = xmlRessourceParam.SelectSingleNode("./value_current").InnerText;
					xmldoc.DocumentElement.Attributes["family"].InnerText = xmlRessourceParam.Attributes["id"].InnerText.Split('.')[1].ToUpper();
				}
			}
			// The factory gets the family read from the name param, or the empty string when none
			// matched. The built document is then loaded into the new component.
			IAdxComponent c = CAdxComponentFactory.getAdxComponentFromType(xmldoc.DocumentElement.Attributes["family"].InnerText, true, this._cfgConfig);
			c.fromXml(xmldoc);
			return c;
		}

		/// <summary>
		///		Search and add datatype to param in dictionnary file
		/// </summary>
		public XmlNode GetDatatypeForParamSQL(XmlDocument pxmlDocDico, string pstrPrefix, XmlNode pxmlNodeParam, string pstrNodeId, Config _cfgConfig)
		{

			// Null is returned when the chosen helper returns null or when anything throws,
			// because the catch block swallows every exception.
			XmlNode bodyResult = null;
			try
			{
				// pstrPrefix is placed in front of the XPath. With "/repository" the manualconf
				// lookup reads
				// /repository/params/param[@id='component.database.manualconf']/value_current.
				switch (pstrNodeId)
				{
					case "database.adonix.sqlinstance":
						// The instance list is read from the registry only when the database is
						// not configured by hand. Any exception makes this method return null.
						if (!Boolean.Parse(pxmlDocDico.SelectSingleNode(pstrPrefix + "/params/param[@id='component.database.manualconf']/value_current").InnerText))
							bodyResult = this.GetDatatypeForParamSqlInstance(pxmlDocDico, pstrPrefix, pxmlNodeParam, pstrNodeId, _cfgConfig);
						else
							bodyResult = this.GetDatatypeForParam(pxmlDocDico, pstrPrefix, pxmlNodeParam, pstrNodeId, _cfgConfig);
						break;
					// dbhome uses the plain datatype when the database is configured by hand, and
					// the registry list of client paths otherwise.
					case "database.software.dbhome":
						if (Boolean.Parse(pxmlDocDico.SelectSingleNode(pstrPrefix + "/params/param[@id='component.database.manualconf']/value_current").InnerText))
							bodyResult = this.GetDatatypeForParam(pxmlDocDico, pstrPrefix, pxmlNodeParam, pstrNodeId, _cfgConfig);
						else
							bodyResult = this.GetDatatypeForParamDbHomeSql(pxmlDocDico, pstrPrefix, pxmlNodeParam, pstrNodeId, _cfgConfig);
						break;
					// The runtime's dbhome always gets the registry list, with no manualconf
					// check.
					case "runtime.odbc.dbhome":
						bodyResult = this.GetDatatypeForParamDbHomeSql(pxmlDocDico, pstrPrefix, pxmlNodeParam, pstrNodeId, _cfgConfig);
						break;
					case "application.http.apachedir":
						bodyResult = this.GetDatatypeForParamApachedir(pxmlDocDico, pstrPrefix, pxmlNodeParam, pstrNodeId, _cfgConfig);
						break;
					// Any other id gets the plain datatype from GetDatatypeForParam.
					default:
						bodyResult = this.GetDatatypeForParam(pxmlDocDico, pstrPrefix, pxmlNodeParam, pstrNodeId, _cfgConfig);
						break;
				}
			}
			catch
			{ }
			return bodyResult;
		}

		/// <summary>
		///		Search and add datatype to param in dictionnary file
		/// </summary>
		public XmlNode GetDatatypeForParamOra(XmlDocument pxmlDocDico, string pstrPrefix, XmlNode pxmlNodeParam, string pstrNodeId, Config _cfgConfig)
		{

			// The same dispatch as GetDatatypeForParamSQL without the sqlinstance case, using home
			// lists from OracleHomeList in place of client paths. Any exception again gives null.
			XmlNode bodyResult = null;
			try
			{
				switch (pstrNodeId)
				{
					case "database.software.dbhome":
						// Here the registry list is used when manualconf is False, and the plain
						// datatype when it is True.
						if (!Boolean.Parse(pxmlDocDico.SelectSingleNode(pstrPrefix + "/params/param[@id='component.database.manualconf']/value_current").InnerText))
							bodyResult = this.GetDatatypeForParamDbHomeOra(pxmlDocDico, pstrPrefix, pxmlNodeParam, pstrNodeId, _cfgConfig);
						else
							bodyResult = this.GetDatatypeForParam(pxmlDocDico, pstrPrefix, pxmlNodeParam, pstrNodeId, _cfgConfig);
						break;
					case "runtime.odbc.dbhome":
						bodyResult = this.GetDatatypeForParamDbHomeOra(pxmlDocDico, pstrPrefix, pxmlNodeParam, pstrNodeId, _cfgConfig);
						break;
					case "application.http.apachedir":
						bodyResult = this.GetDatatypeForParamApachedir(pxmlDocDico, pstrPrefix, pxmlNodeParam, pstrNodeId, _cfgConfig);
						break;
					default:
						bodyResult = this.GetDatatypeForParam(pxmlDocDico, pstrPrefix, pxmlNodeParam, pstrNodeId, _cfgConfig);
						break;
				}
			}
			catch
			{ }
			return bodyResult;
		}

		/// <summary>
		///		Search and add datatype to param in dictionnary file
		/// </summary>
		public XmlNode GetDatatypeForParamDbHomeOra(XmlDocument pxmlDocDico, string pstrPrefix, XmlNode pxmlNodeParam, string pstrNodeId, Config _cfgConfig)
		{
			XmlNode bodyResult = null;
			// The param node must have a servername child. A missing one throws, and the
			// dispatching methods turn that into null.
			string strServer = pxmlNodeParam.SelectSingleNode("./servername").InnerText;
			Serveur srv = ServeurProvider.getServeur(strServer, this._cfgConfig);

			// When chargeServeur fails no dialog is shown. Only the status text changes, and null
			// is returned.
			if (this.chargeServeur(srv, this._cfgConfig))
			{
				this._console.FastDialog.alert(IConsoleAlertIcon.Info, this._textHelper.getText("msgLoadingChoices"));
				SadFsq sdfsq = new SadFsq(srv, this._cfgConfig);
				string response = sdfsq.connect();
				if (response == AdxServeur.CST_RESPONSE_OK)
				{
					if (sdfsq.PlateForm == ConfigCST.CST_UNIX)
					{
						// On Unix no Oracle homes are listed, and the plain datatype from the
						// dictionary is used.
						bodyResult = this.GetDatatypeForParam(pxmlDocDico, pstrPrefix, pxmlNodeParam, pstrNodeId, _cfgConfig);
					}
					else
					{
						// The datatype is built as markup: type M followed by one option per home.
						// The markup is then parsed and its root returned.
						string strBodyResult = "<datatype><type>M</type>";
						Hashtable tblOracleHome = new Hashtable();
						response = this.OracleHomeList(sdfsq, tblOracleHome, this._cfgConfig);
						if (response == AdxServeur.CST_RESPONSE_OK)
						{
							// Hashtable key order is not defined, so the option order can differ
							// from the registry order.
							foreach (string key in tblOracleHome.Keys)
							{
								// Each option label is wrapped in an element named after the
								// current UI language in lower case, with the home path as the
								// option value.
								strBodyResult += ("<option value=\"" + tblOracleHome[key] + "\"><" + this._textHelper.getLang().ToLower() + ">" + key + "</" + this._textHelper.getLang().ToLower() + "></option>");
							}
							XmlDocument xmldocNode = new XmlDocument();
							xmldocNode.LoadXml(strBodyResult + "</datatype>");
							bodyResult = xmldocNode.DocumentElement;
						}
						else
						{
							// On a registry failure the error is shown and null is returned. The
							// close calls after this block then run a second time.
							sdfsq.close();
							this._console.FastDialog.closeAlert();
							MessageBox.Show(this._textHelper.getText("errCanGetDbHomeOra") + "\r\n" + response, this._textHelper.getText("errCanGetDbHome"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						}
					}
					sdfsq.close();
					this._console.FastDialog.closeAlert();
				}
				else
				{
					sdfsq.close();
					this._console.FastDialog.closeAlert();
					MessageBox.Show(this._textHelper.getText("errCanGetDbHome") + "\r\n" + response, this._textHelper.getText("errCanGetDbHome"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
			}
			else
			{
				this._console.StatusText = this._textHelper.getText("errCanGetDbHome");
			}
			return bodyResult;
		}

		/// <summary>
		/// Read OracleHome values from registry
		/// </summary>
		public string OracleHomeList(SadFsq pSadfsqCli, Hashtable ptblValues, Config pConfig)
		{
			ArrayList arlOracleHomeKey = new ArrayList();
			// ptblValues is filled in place, mapping each home name to its path. The return value
			// is the first failing registry response, or else the last one.
			string response = this.GetRegistrySubKeys(pSadfsqCli, "SOFTWARE\\ORACLE", out arlOracleHomeKey);
			if (response == AdxServeur.CST_RESPONSE_OK)
			{
				// A failing read under any subkey returns at once with that response. Homes from
				// later subkeys are dropped, while those already in ptblValues stay.
				foreach (string s in arlOracleHomeKey)
				{
					// Only subkeys beginning with KEY_ or HOME are read as Oracle homes.
					if (s.StartsWith("KEY_") || s.StartsWith("HOME"))
					{
						ArrayList arlOracleHomeName = new ArrayList();
						// Name and path are both read from the same subkey.
						response = this.GetRegistryValue(pSadfsqCli, "SOFTWARE\\ORACLE\\" + s, "ORACLE_HOME_NAME", out arlOracleHomeName);
						if (response == AdxServeur.CST_RESPONSE_OK)
						{
							foreach (string strOracleName in arlOracleHomeName)
							{
								ArrayList arlOracleHomePath = new ArrayList();
								// The path is read once for each name, so every name is paired
								// with every path read from that subkey. Names [A] and paths [p1,
								// p2] give A mapped to p1 and A(1) mapped to p2.
								response = this.GetRegistryValue(pSadfsqCli, "SOFTWARE\\ORACLE\\" + s, "ORACLE_HOME", out arlOracleHomePath);
								if (response == AdxServeur.CST_RESPONSE_OK)
								{
									foreach (string strOraclePath in arlOracleHomePath)
									{
										// A second home with the same name but a different path is
										// stored under the name with "(1)" appended. A third
										// distinct path under that name makes Hashtable.Add throw.
										if (!ptblValues.ContainsKey(strOracleName))
											ptblValues.Add(strOracleName, strOraclePath);
										else if ((string)ptblValues[strOracleName] != strOraclePath)
											ptblValues.Add(strOracleName + "(1)", strOraclePath);
									}
								}
								else
									return response;
							}
						}
						else
							return response;
					}
				}
			}
			// With no KEY_ or HOME subkey this returns the subkey read's response, so an empty
			// table can come back with OK.
			return response;
		}

		/// <summary>
		///		Search and add datatype to param in dictionnary file
		/// </summary>
		public XmlNode GetDatatypeForParamDbHomeSql(XmlDocument pxmlDocDico, string pstrPrefix, XmlNode pxmlNodeParam, string pstrNodeId, Config _cfgConfig)
		{
			XmlNode bodyResult = null;
			string strServer = pxmlNodeParam.SelectSingleNode("./servername").InnerText;
			Serveur srv = ServeurProvider.getServeur(strServer, this._cfgConfig);

			if (this.chargeServeur(srv, this._cfgConfig))
			{
				this._console.FastDialog.alert(IConsoleAlertIcon.Info, this._textHelper.getText("msgLoadingChoices"));
				SadFsq sdfsq = new SadFsq(srv, this._cfgConfig);
				string response = sdfsq.connect();
				if (response == AdxServeur.CST_RESPONSE_OK)
				{
					// A Unix host has no client path list. The error names the platform, and null
					// is returned.
					if (sdfsq.PlateForm == ConfigCST.CST_UNIX)
					{
						sdfsq.close();
						this._console.FastDialog.closeAlert();
						MessageBox.Show(this._textHelper.getText("errCanGetDbHomeSQL") + "\r\n" + ConfigCST.CST_UNIX, this._textHelper.getText("errCanGetDbHomeSQL"), MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
					else
					{
						string strBodyResult = "<datatype><type>M</type>";
						Hashtable tblSqlClient = new Hashtable();
						// SqlClientPath fills the table with labels of the form "version -
						// (path)", each mapped to the path.
						response = this.SqlClientPath(sdfsq, tblSqlClient, this._cfgConfig);
						if (response == AdxServeur.CST_RESPONSE_OK)
						{
							foreach (string key in tblSqlClient.Keys)
							{
								strBodyResult += ("<option value=\"" + tblSqlClient[key] + "\"><" + this._textHelper.getLang().ToLower() + ">" + key + "</" + this._textHelper.getLang().ToLower() + "></option>");
							}
							XmlDocument xmldocNode = new XmlDocument();
							xmldocNode.LoadXml(strBodyResult + "</datatype>");
							bodyResult = xmldocNode.DocumentElement;
						}
						else
						{
							sdfsq.close();
							this._console.FastDialog.closeAlert();
							MessageBox.Show(this._textHelper.getText("errCanGetDbHomeSQL") + "\r\n" + response, this._textHelper.getText("errCanGetDbHomeSQL"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						}
					}
					sdfsq.close();
					this._console.FastDialog.closeAlert();
				}
				else
				{
					sdfsq.close();
					this._console.FastDialog.closeAlert();
					MessageBox.Show(this._textHelper.getText("errCanGetDbHomeSQL") + "\r\n" + response, this._textHelper.getText("errCanGetDbHomeSQL"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
			}
			else
			{
				this._console.StatusText = this._textHelper.getText("errCanGetDbHomeSQL");
			}
			return bodyResult;
		}

		/// <summary>
		/// Read SQLClient path values from registry
		/// </summary>
		public string SqlClientPath(SadFsq pSadfsqCli, Hashtable ptblValues, Config pConfig)
		{
			// The three lists are reused for each registry version key. arlPath gets SQLPath
			// values, alsWow6432Node gets Path values and arlVersion gets CurrentVersion values,
			// and each later key clears them first.
			ArrayList arlVersion = new ArrayList();
			ArrayList arlPath = new ArrayList();
			ArrayList alsWow6432Node = new ArrayList();

			// SQL Server 2000
			string response = AdxRegRead(pSadfsqCli, arlPath, "SOFTWARE\\Microsoft\\Microsoft SQL Server\\80\\Tools\\ClientSetup", "SQLPath", pConfig);
			// A missing registry key only means that client version is not installed, so the scan
			// goes on. Any other failure aborts and returns that error.
			if (response != AdxServeur.CST_RESPONSE_OK && !response.StartsWith(this._textHelper.getText("errRegistryKeyNotFound"))) return response;
			// The Path value of the same key goes into alsWow6432Node. Its entries are used only
			// to fill in an absent SQLPath entry.
			response = AdxRegRead(pSadfsqCli, alsWow6432Node, "SOFTWARE\\Microsoft\\Microsoft SQL Server\\80\\Tools\\ClientSetup", "Path", pConfig);
			if (response != AdxServeur.CST_RESPONSE_OK && !response.StartsWith(this._textHelper.getText("errRegistryKeyNotFound"))) return response;
			// When the 32-bit and 64-bit registry views return different numbers of paths, the
			// missing path is rebuilt from the "Path" value by dropping its last 6 characters,
			// placed first or last depending on the "32" prefix (first when no SQLPath was read).
			if (arlPath.Count < alsWow6432Node.Count)
			{
				if (arlPath.Count == 0 || ((string)arlPath[0]).StartsWith("32"))
					arlPath.Insert(0, ((string)alsWow6432Node[0]).Remove(((string)alsWow6432Node[0]).Length - 6));
				else
					arlPath.Add(((string)alsWow6432Node[1]).Remove(((string)alsWow6432Node[1]).Length - 6));
			}
			// Versions are read only when at least one path exists.
			if (arlPath.Count > 0)
			{
				response = AdxRegRead(pSadfsqCli, arlVersion, "SOFTWARE\\Microsoft\\Microsoft SQL Server\\80\\Tools\\ClientSetup\\CurrentVersion", "CurrentVersion", pConfig);
				if (response != AdxServeur.CST_RESPONSE_OK && !response.StartsWith(this._textHelper.getText("errRegistryKeyNotFound"))) return response;
				// Pairing depends on the counts. With more paths than versions, version 0 pairs
				// with path 0 when their first four characters match, else with path 1. With equal
				// counts, entries pair by index. With fewer paths, path 0 pairs with version 0 or
				// version 1 by the same test.
				if (arlVersion.Count > 0)
				{
					// arlPath is well sorted ?
					if (arlPath.Count > arlVersion.Count)
					{
						// Entries read from the registry carry a leading prefix. The first 4
						// characters are matched to pair a version with a path, and the real value
						// starts at index 8.
						if (((string)arlVersion[0]).Substring(0, 4) == ((string)arlPath[0]).Substring(0, 4))
						{
							// For example, a version whose text from index 8 is 10.0 and a path
							// whose text from index 8 is C:\Tools give the key "10.0 - (C:\Tools)"
							// mapped to C:\Tools.
							if (((string)arlVersion[0]).Substring(8).Trim() != "" && ((string)arlPath[0]).Substring(8).Trim() != "" && !ptblValues.ContainsKey(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")"))
							{
								// A client is listed only when osql.exe exists under its binn
								// folder. The key "version - (path)" keeps an install from being
								// added twice.
								if (pSadfsqCli.isFileExist(((string)arlPath[0]).Substring(8).Trim() + "\\binn\\osql.exe") == AdxServeur.CST_RESPONSE_OK)
									ptblValues.Add(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")", ((string)arlPath[0]).Substring(8).Trim());
							}
						}
						else
						{
							// Here the first four characters differ, so the first version pairs
							// with the second path.
							if (((string)arlVersion[0]).Substring(8).Trim() != "" && ((string)arlPath[1]).Substring(8).Trim() != "" && !ptblValues.ContainsKey(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[1]).Substring(8).Trim() + ")"))
							{
								if (pSadfsqCli.isFileExist(((string)arlPath[1]).Substring(8).Trim() + "\\binn\\osql.exe") == AdxServeur.CST_RESPONSE_OK)
									ptblValues.Add(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[1]).Substring(8).Trim() + ")", ((string)arlPath[1]).Substring(8).Trim());
							}
						}
					}
					else if (arlPath.Count == arlVersion.Count)
					{
						// arlPath is well sorted !
						if (arlVersion.Count == arlPath.Count)
						{
							// Equal counts pair entries index by index. Each pair is added only
							// when both texts are non-blank, the key is not yet in the table, and
							// osql.exe exists under the path.
							for (int i = 0; i < arlPath.Count; i++)
							{
								if (((string)arlVersion[i]).Substring(8).Trim() != "" && ((string)arlPath[i]).Substring(8).Trim() != "" && !ptblValues.ContainsKey(((string)arlVersion[i]).Substring(8).Trim() + " - (" + ((string)arlPath[i]).Substring(8).Trim() + ")"))
								{
									if (pSadfsqCli.isFileExist(((string)arlPath[i]).Substring(8).Trim() + "\\binn\\osql.exe") == AdxServeur.CST_RESPONSE_OK)
										ptblValues.Add(((string)arlVersion[i]).Substring(8).Trim() + " - (" + ((string)arlPath[i]).Substring(8).Trim() + ")", ((string)arlPath[i]).Substring(8).Trim());
								}
							}
						}
					}
					else
					{
						// With fewer paths than versions, path 0 pairs with version 0 when the
						// first four characters match.
						if (((string)arlVersion[0]).Substring(0, 4) == ((string)arlPath[0]).Substring(0, 4))
						{
							if (((string)arlVersion[0]).Substring(8).Trim() != "" && ((string)arlPath[0]).Substring(8).Trim() != "" && !ptblValues.ContainsKey(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")"))
							{
								if (pSadfsqCli.isFileExist(((string)arlPath[0]).Substring(8).Trim() + "\\binn\\osql.exe") == AdxServeur.CST_RESPONSE_OK)
									ptblValues.Add(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")", ((string)arlPath[0]).Substring(8).Trim());
							}
						}
						else
						{
							// Otherwise path 0 pairs with the second version.
							if (((string)arlVersion[1]).Substring(8).Trim() != "" && ((string)arlPath[0]).Substring(8).Trim() != "" && !ptblValues.ContainsKey(((string)arlVersion[1]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")"))
							{
								if (pSadfsqCli.isFileExist(((string)arlPath[0]).Substring(8).Trim() + "\\binn\\osql.exe") == AdxServeur.CST_RESPONSE_OK)
									ptblValues.Add(((string)arlVersion[1]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")", ((string)arlPath[0]).Substring(8).Trim());
							}
						}
					}
				}
			}

			// SQL Server 2005
			arlVersion.Clear();
			// The lists are cleared so values from the previous key never pair with this key's
			// values.
			arlPath.Clear();
			alsWow6432Node.Clear();
			response = AdxRegRead(pSadfsqCli, arlPath, "SOFTWARE\\Microsoft\\Microsoft SQL Server\\90\\Tools\\ClientSetup", "SQLPath", pConfig);
			// Any error other than an absent key returns at once, so later version keys are not
			// scanned.
			if (response != AdxServeur.CST_RESPONSE_OK && !response.StartsWith(this._textHelper.getText("errRegistryKeyNotFound"))) return response;
			response = AdxRegRead(pSadfsqCli, alsWow6432Node, "SOFTWARE\\Microsoft\\Microsoft SQL Server\\90\\Tools\\ClientSetup", "Path", pConfig);
			if (response != AdxServeur.CST_RESPONSE_OK && !response.StartsWith(this._textHelper.getText("errRegistryKeyNotFound"))) return response;
			// The same fill rule applies to this key's Path values before pairing.
			if (arlPath.Count < alsWow6432Node.Count)
			{
				if (((string)arlPath[0]).StartsWith("32"))
					arlPath.Insert(0, ((string)alsWow6432Node[0]).Remove(((string)alsWow6432Node[0]).Length - 6));
				else
					arlPath.Add(((string)alsWow6432Node[1]).Remove(((string)alsWow6432Node[1]).Length - 6));
			}
			if (arlPath.Count > 0)
			{
				// Version and path pairing below follows the same three count cases as the first
				// key.
				response = AdxRegRead(pSadfsqCli, arlVersion, "SOFTWARE\\Microsoft\\Microsoft SQL Server\\90\\Tools\\ClientSetup\\CurrentVersion", "CurrentVersion", pConfig);
				if (response != AdxServeur.CST_RESPONSE_OK && !response.StartsWith(this._textHelper.getText("errRegistryKeyNotFound"))) return response;
				if (arlVersion.Count > 0)
				{
					// arlPath is well sorted ?
					if (arlPath.Count > arlVersion.Count)
					{
						if (((string)arlVersion[0]).Substring(0, 4) == ((string)arlPath[0]).Substring(0, 4))
						{
							if (((string)arlVersion[0]).Substring(8).Trim() != "" && ((string)arlPath[0]).Substring(8).Trim() != "" && !ptblValues.ContainsKey(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")"))
							{
								if (pSadfsqCli.isFileExist(((string)arlPath[0]).Substring(8).Trim() + "\\binn\\osql.exe") == AdxServeur.CST_RESPONSE_OK)
									ptblValues.Add(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")", ((string)arlPath[0]).Substring(8).Trim());
							}
						}
						else
						{
							if (((string)arlVersion[0]).Substring(8).Trim() != "" && ((string)arlPath[1]).Substring(8).Trim() != "" && !ptblValues.ContainsKey(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[1]).Substring(8).Trim() + ")"))
							{
								if (pSadfsqCli.isFileExist(((string)arlPath[1]).Substring(8).Trim() + "\\binn\\osql.exe") == AdxServeur.CST_RESPONSE_OK)
									ptblValues.Add(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[1]).Substring(8).Trim() + ")", ((string)arlPath[1]).Substring(8).Trim());
							}
						}
					}
					else if (arlPath.Count == arlVersion.Count)
					{
						// arlPath is well sorted !
						if (arlVersion.Count == arlPath.Count)
						{
							// Table keys combine version and path, so a client already found under
							// an earlier key is not added twice.
							for (int i = 0; i < arlPath.Count; i++)
							{
								if (((string)arlVersion[i]).Substring(8).Trim() != "" && ((string)arlPath[i]).Substring(8).Trim() != "" && !ptblValues.ContainsKey(((string)arlVersion[i]).Substring(8).Trim() + " - (" + ((string)arlPath[i]).Substring(8).Trim() + ")"))
								{
									if (pSadfsqCli.isFileExist(((string)arlPath[i]).Substring(8).Trim() + "\\binn\\osql.exe") == AdxServeur.CST_RESPONSE_OK)
										ptblValues.Add(((string)arlVersion[i]).Substring(8).Trim() + " - (" + ((string)arlPath[i]).Substring(8).Trim() + ")", ((string)arlPath[i]).Substring(8).Trim());
								}
							}
						}
					}
					else
					{
						if (((string)arlVersion[0]).Substring(0, 4) == ((string)arlPath[0]).Substring(0, 4))
						{
							if (((string)arlVersion[0]).Substring(8).Trim() != "" && ((string)arlPath[0]).Substring(8).Trim() != "" && !ptblValues.ContainsKey(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")"))
							{
								if (pSadfsqCli.isFileExist(((string)arlPath[0]).Substring(8).Trim() + "\\binn\\osql.exe") == AdxServeur.CST_RESPONSE_OK)
									ptblValues.Add(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")", ((string)arlPath[0]).Substring(8).Trim());
							}
						}
						else
						{
							if (((string)arlVersion[1]).Substring(8).Trim() != "" && ((string)arlPath[0]).Substring(8).Trim() != "" && !ptblValues.ContainsKey(((string)arlVersion[1]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")"))
							{
								if (pSadfsqCli.isFileExist(((string)arlPath[0]).Substring(8).Trim() + "\\binn\\osql.exe") == AdxServeur.CST_RESPONSE_OK)
									ptblValues.Add(((string)arlVersion[1]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")", ((string)arlPath[0]).Substring(8).Trim());
							}
						}
					}
				}
			}

			// SQL Server 2008
			arlVersion.Clear();
			// Cleared again before the third version key is read.
			arlPath.Clear();
			alsWow6432Node.Clear();
			response = AdxRegRead(pSadfsqCli, arlPath, "SOFTWARE\\Microsoft\\Microsoft SQL Server\\100\\Tools\\ClientSetup", "SQLPath", pConfig);
			// As with the earlier keys, only an absent-key error lets the scan go on.
			if (response != AdxServeur.CST_RESPONSE_OK && !response.StartsWith(this._textHelper.getText("errRegistryKeyNotFound"))) return response;
			response = AdxRegRead(pSadfsqCli, alsWow6432Node, "SOFTWARE\\Microsoft\\Microsoft SQL Server\\100\\Tools\\ClientSetup", "Path", pConfig);
			if (response != AdxServeur.CST_RESPONSE_OK && !response.StartsWith(this._textHelper.getText("errRegistryKeyNotFound"))) return response;
			if (arlPath.Count < alsWow6432Node.Count)
			{
				if (((string)arlPath[0]).StartsWith("32"))
					arlPath.Insert(0, ((string)alsWow6432Node[0]).Remove(((string)alsWow6432Node[0]).Length - 6));
				else
					arlPath.Add(((string)alsWow6432Node[1]).Remove(((string)alsWow6432Node[1]).Length - 6));
			}
			if (arlPath.Count > 0)
			{
				// CurrentVersion for this key feeds the same pairing as above.
				response = AdxRegRead(pSadfsqCli, arlVersion, "SOFTWARE\\Microsoft\\Microsoft SQL Server\\100\\Tools\\ClientSetup\\CurrentVersion", "CurrentVersion", pConfig);
				if (response != AdxServeur.CST_RESPONSE_OK && !response.StartsWith(this._textHelper.getText("errRegistryKeyNotFound"))) return response;
				if (arlVersion.Count > 0)
				{
					// arlPath is well sorted ?
					if (arlPath.Count > arlVersion.Count)
					{
						if (((string)arlVersion[0]).Substring(0, 4) == ((string)arlPath[0]).Substring(0, 4))
						{
							if (((string)arlVersion[0]).Substring(8).Trim() != "" && ((string)arlPath[0]).Substring(8).Trim() != "" && !ptblValues.ContainsKey(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")"))
							{
								if (pSadfsqCli.isFileExist(((string)arlPath[0]).Substring(8).Trim() + "\\binn\\osql.exe") == AdxServeur.CST_RESPONSE_OK)
									ptblValues.Add(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")", ((string)arlPath[0]).Substring(8).Trim());
							}
						}
						else
						{
							if (((string)arlVersion[0]).Substring(8).Trim() != "" && ((string)arlPath[1]).Substring(8).Trim() != "" && !ptblValues.ContainsKey(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[1]).Substring(8).Trim() + ")"))
							{
								if (pSadfsqCli.isFileExist(((string)arlPath[1]).Substring(8).Trim() + "\\binn\\osql.exe") == AdxServeur.CST_RESPONSE_OK)
									ptblValues.Add(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[1]).Substring(8).Trim() + ")", ((string)arlPath[1]).Substring(8).Trim());
							}
						}
					}
					else if (arlPath.Count == arlVersion.Count)
					{
						// arlPath is well sorted !
						if (arlVersion.Count == arlPath.Count)
						{
							// Equal counts again pair by index, with the same osql.exe check.
							for (int i = 0; i < arlPath.Count; i++)
							{
								if (((string)arlVersion[i]).Substring(8).Trim() != "" && ((string)arlPath[i]).Substring(8).Trim() != "" && !ptblValues.ContainsKey(((string)arlVersion[i]).Substring(8).Trim() + " - (" + ((string)arlPath[i]).Substring(8).Trim() + ")"))
								{
									if (pSadfsqCli.isFileExist(((string)arlPath[i]).Substring(8).Trim() + "\\binn\\osql.exe") == AdxServeur.CST_RESPONSE_OK)
										ptblValues.Add(((string)arlVersion[i]).Substring(8).Trim() + " - (" + ((string)arlPath[i]).Substring(8).Trim() + ")", ((string)arlPath[i]).Substring(8).Trim());
								}
							}
						}
					}
					else
					{
						if (((string)arlVersion[0]).Substring(0, 4) == ((string)arlPath[0]).Substring(0, 4))
						{
							if (((string)arlVersion[0]).Substring(8).Trim() != "" && ((string)arlPath[0]).Substring(8).Trim() != "" && !ptblValues.ContainsKey(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")"))
							{
								if (pSadfsqCli.isFileExist(((string)arlPath[0]).Substring(8).Trim() + "\\binn\\osql.exe") == AdxServeur.CST_RESPONSE_OK)
									ptblValues.Add(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")", ((string)arlPath[0]).Substring(8).Trim());
							}
						}
						else
						{
							if (((string)arlVersion[1]).Substring(8).Trim() != "" && ((string)arlPath[0]).Substring(8).Trim() != "" && !ptblValues.ContainsKey(((string)arlVersion[1]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")"))
							{
								if (pSadfsqCli.isFileExist(((string)arlPath[0]).Substring(8).Trim() + "\\binn\\osql.exe") == AdxServeur.CST_RESPONSE_OK)
									ptblValues.Add(((string)arlVersion[1]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")", ((string)arlPath[0]).Substring(8).Trim());
							}
						}
					}
				}
			}

			// SQL Server 2012
			arlVersion.Clear();
			// Cleared again before the last version key is read.
			arlPath.Clear();
			alsWow6432Node.Clear();
			response = AdxRegRead(pSadfsqCli, arlPath, "SOFTWARE\\Microsoft\\Microsoft SQL Server\\110\\Tools\\ClientSetup", "SQLPath", pConfig);
			// An error here ends the method with that response, keeping the clients found under
			// earlier keys in ptblValues.
			if (response != AdxServeur.CST_RESPONSE_OK && !response.StartsWith(this._textHelper.getText("errRegistryKeyNotFound"))) return response;
			response = AdxRegRead(pSadfsqCli, alsWow6432Node, "SOFTWARE\\Microsoft\\Microsoft SQL Server\\110\\Tools\\ClientSetup", "Path", pConfig);
			if (response != AdxServeur.CST_RESPONSE_OK && !response.StartsWith(this._textHelper.getText("errRegistryKeyNotFound"))) return response;
			if (arlPath.Count < alsWow6432Node.Count)
			{
				if (((string)arlPath[0]).StartsWith("32"))
					arlPath.Insert(0, ((string)alsWow6432Node[0]).Remove(((string)alsWow6432Node[0]).Length - 6));
				else
					arlPath.Add(((string)alsWow6432Node[1]).Remove(((string)alsWow6432Node[1]).Length - 6));
			}
			if (arlPath.Count > 0)
			{
				// The last key's versions are paired the same way.
				response = AdxRegRead(pSadfsqCli, arlVersion, "SOFTWARE\\Microsoft\\Microsoft SQL Server\\110\\Tools\\ClientSetup\\CurrentVersion", "CurrentVersion", pConfig);
				if (response != AdxServeur.CST_RESPONSE_OK && !response.StartsWith(this._textHelper.getText("errRegistryKeyNotFound"))) return response;
				if (arlVersion.Count > 0)
				{
					// arlPath is well sorted ?
					if (arlPath.Count > arlVersion.Count)
					{
						if (((string)arlVersion[0]).Substring(0, 4) == ((string)arlPath[0]).Substring(0, 4))
						{
							if (((string)arlVersion[0]).Substring(8).Trim() != "" && ((string)arlPath[0]).Substring(8).Trim() != "" && !ptblValues.ContainsKey(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")"))
							{
								if (pSadfsqCli.isFileExist(((string)arlPath[0]).Substring(8).Trim() + "\\binn\\osql.exe") == AdxServeur.CST_RESPONSE_OK)
									ptblValues.Add(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")", ((string)arlPath[0]).Substring(8).Trim());
							}
						}
						else
						{
							if (((string)arlVersion[0]).Substring(8).Trim() != "" && ((string)arlPath[1]).Substring(8).Trim() != "" && !ptblValues.ContainsKey(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[1]).Substring(8).Trim() + ")"))
							{
								if (pSadfsqCli.isFileExist(((string)arlPath[1]).Substring(8).Trim() + "\\binn\\osql.exe") == AdxServeur.CST_RESPONSE_OK)
									ptblValues.Add(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[1]).Substring(8).Trim() + ")", ((string)arlPath[1]).Substring(8).Trim());
							}
						}
					}
					else if (arlPath.Count == arlVersion.Count)
					{
						// arlPath is well sorted !
						if (arlVersion.Count == arlPath.Count)
						{
							// Pairs by index for the last key, with the same checks.
							for (int i = 0; i < arlPath.Count; i++)
							{
								if (((string)arlVersion[i]).Substring(8).Trim() != "" && ((string)arlPath[i]).Substring(8).Trim() != "" && !ptblValues.ContainsKey(((string)arlVersion[i]).Substring(8).Trim() + " - (" + ((string)arlPath[i]).Substring(8).Trim() + ")"))
								{
									if (pSadfsqCli.isFileExist(((string)arlPath[i]).Substring(8).Trim() + "\\binn\\osql.exe") == AdxServeur.CST_RESPONSE_OK)
										ptblValues.Add(((string)arlVersion[i]).Substring(8).Trim() + " - (" + ((string)arlPath[i]).Substring(8).Trim() + ")", ((string)arlPath[i]).Substring(8).Trim());
								}
							}
						}
					}
					else
					{
						if (((string)arlVersion[0]).Substring(0, 4) == ((string)arlPath[0]).Substring(0, 4))
						{
							if (((string)arlVersion[0]).Substring(8).Trim() != "" && ((string)arlPath[0]).Substring(8).Trim() != "" && !ptblValues.ContainsKey(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")"))
							{
								if (pSadfsqCli.isFileExist(((string)arlPath[0]).Substring(8).Trim() + "\\binn\\osql.exe") == AdxServeur.CST_RESPONSE_OK)
									ptblValues.Add(((string)arlVersion[0]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")", ((string)arlPath[0]).Substring(8).Trim());
							}
						}
						else
						{
							if (((string)arlVersion[1]).Substring(8).Trim() != "" && ((string)arlPath[0]).Substring(8).Trim() != "" && !ptblValues.ContainsKey(((string)arlVersion[1]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")"))
							{
								if (pSadfsqCli.isFileExist(((string)arlPath[0]).Substring(8).Trim() + "\\binn\\osql.exe") == AdxServeur.CST_RESPONSE_OK)
									ptblValues.Add(((string)arlVersion[1]).Substring(8).Trim() + " - (" + ((string)arlPath[0]).Substring(8).Trim() + ")", ((string)arlPath[0]).Substring(8).Trim());
							}
						}
					}
				}
			}
			// Reaching this point always reports success, even when no client was found.
			return AdxServeur.CST_RESPONSE_OK;
		}

		/// <summary>
		///		Search and add datatype to param in dictionnary file
		/// </summary>
		public XmlNode GetDatatypeForParamSqlInstance(XmlDocument pxmlDocDico, string pstrPrefix, XmlNode pxmlNodeParam, string pstrNodeId, Config _cfgConfig)
		{
			XmlNode bodyResult = null;
			string strServer = pxmlNodeParam.SelectSingleNode("./servername").InnerText;
			Serveur srv = ServeurProvider.getServeur(strServer, this._cfgConfig);

			if (this.chargeServeur(srv, this._cfgConfig))
			{
				this._console.FastDialog.alert(IConsoleAlertIcon.Info, this._textHelper.getText("msgLoadingChoices"));
				SadFsq sdfsq = new SadFsq(srv, this._cfgConfig);
				string response = sdfsq.connect();
				if (response == AdxServeur.CST_RESPONSE_OK)
				{
					// Instance lists are not read from Unix hosts. The error names the platform,
					// and null is returned.
					if (sdfsq.PlateForm == ConfigCST.CST_UNIX)
					{
						sdfsq.close();
						this._console.FastDialog.closeAlert();
						MessageBox.Show(this._textHelper.getText("errCanSQLInstanceList") + "\r\n" + ConfigCST.CST_UNIX, this._textHelper.getText("errCanSQLInstanceList"), MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
					else
					{
						string strBodyResult = "<datatype><type>M</type>";
						ArrayList arlSqlInstance = new ArrayList();
						// SQLInstanceList fills an ArrayList, so options keep the order found, and
						// each instance name serves as both the option value and its label.
						response = this.SQLInstanceList(sdfsq, arlSqlInstance, this._cfgConfig);
						if (response == AdxServeur.CST_RESPONSE_OK)
						{
							foreach (string strSqlInstance in arlSqlInstance)
							{
								strBodyResult += ("<option value=\"" + strSqlInstance + "\"><" + this._textHelper.getLang().ToLower() + ">" + strSqlInstance + "</" + this._textHelper.getLang().ToLower() + "></option>");
							}
							XmlDocument xmldocNode = new XmlDocument();
							xmldocNode.LoadXml(strBodyResult + "</datatype>");
							bodyResult = xmldocNode.DocumentElement;
						}
						else
						{
							sdfsq.close();
							this._console.FastDialog.closeAlert();
							MessageBox.Show(this._textHelper.getText("errCanSQLInstanceList") + "\r\n" + response, this._textHelper.getText("errCanSQLInstanceList"), MessageBoxButtons.OK, MessageBoxIcon.Error);
						}
					}
					sdfsq.close();
					this._console.FastDialog.closeAlert();
				}
				else
				{
					sdfsq.close();
					this._console.FastDialog.closeAlert();
					MessageBox.Show(this._textHelper.getText("errCanSQLInstanceList") + "\r\n" + response, this._textHelper.getText("errCanSQLInstanceList"), MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
			}
			else
			{
				this._console.StatusText = this._textHelper.getText("errCanSQLInstanceList");
			}
			return bodyResult;
		}

		/// <summary>
		/// Read SQLClient InstalledInstances value from registry
		/// </summary>
		public string SQLInstanceList(SadFsq pSadfsqCli, ArrayList plstInstance, Config pConfig)
		{
			string TheResult = null;
			ArrayList arrLstKeyValue = new ArrayList();
			// InstalledInstances can come back as several strings, and each one is split and added
			// in order.
			TheResult = this.GetRegistryValue(pSadfsqCli, "SOFTWARE\\Microsoft\\Microsoft SQL Server", "InstalledInstances", out arrLstKeyValue);
			if (TheResult == AdxServeur.CST_RESPONSE_OK)
			{
				foreach (string s in arrLstKeyValue)
				{
					// Splitting on an empty char array splits on white space. The default instance
					// MSSQLSERVER is left out, and duplicates and blanks are skipped.
					string[] tmpTabInstance = s.Split(new char[0]);
					foreach (string tmpstr in tmpTabInstance)
					{
						string strInstanceName = tmpstr.Trim();
						// For example, "MSSQLSERVER SQLEXPRESS" adds only SQLEXPRESS, and a second
						// SQLEXPRESS found later is skipped.
						if (strInstanceName != "" && !plstInstance.Contains(strInstanceName) && strInstanceName != "MSSQLSERVER")
							plstInstance.Add(strInstanceName);
					}
				}
			}
			// The registry response is returned as is. On failure the list is left unchanged.
			return TheResult;
		}

		/// <summary>
		///		Check if runtime is started
		/// </summary>
		public bool isRuntimeStarted(Serveur psrvRuntime, Config pConfig)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[psrvRuntime=\"" + psrvRuntime + "\",pConfig=\"" + pConfig + "\"]");

			// Starts true and turns false only when the reply carries the error prefix.
			bool bReturn = true;

			AdxdWhat whatAdxd = new AdxdWhat(psrvRuntime.getHostName(), psrvRuntime.getPort(), psrvRuntime.getUser(), psrvRuntime.getPwd(), pConfig);
			// Asking for CST_ADXDIR serves as the probe. Any reply that does not start with
			// CST_ERR_MESSAGE_PREFIX counts as a running runtime.
			string strPlateForm = whatAdxd.AskWhat(CommCST.CST_ADXDIR);
			if (strPlateForm.StartsWith(CommCST.CST_ERR_MESSAGE_PREFIX))
			{
				bReturn = false;
			}
			else
			{
				// A successful probe also copies the detected platform onto the Serveur passed in.
				psrvRuntime.PlateForm = whatAdxd.PlateForm;
			}
			// The AdxdWhat connection is closed on both outcomes.
			whatAdxd.close();
			return bReturn;
		}

		/// <summary>
		/// Check if at least one user is connected
		/// </summary>
		public bool isUserConnected(IAdxComponent pCompRuntime, IAdxSolution pAdxSol)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[pCompRuntime=\"" + pCompRuntime + "\",pAdxSol=\"" + pAdxSol + "\"]");

			string strServerRun = pCompRuntime.ServerName;
			string strPath = pCompRuntime.Path;

			// The runtime's port comes from runtime.adxd.adxport, trimmed.
			string strPort = pCompRuntime.dictionnaryGet("runtime.adxd.adxport").Trim();

			// The sessions form is built and loaded without being shown. It is used only to read
			// NbUsers and is then closed.
			Frm_Sessions frmSession = new Frm_Sessions(pAdxSol, strServerRun, strPort, strPath, this, this._cfgConfig);
			frmSession.chargeListeUtilisateurs();
			int nbUsers = frmSession.NbUsers;
			frmSession.Close();

			// A count of -1 is treated as connected users, so callers assume users may be present
			// whenever the count is unknown.
			if (nbUsers > 0 || nbUsers == -1)
				return true;
			else
				return false;
		}

		/// <summary>
		/// Show users list
		/// </summary>
		public void showUsers(IAdxComponent pCompRuntime, IAdxSolution pAdxSol)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[pCompRuntime=\"" + pCompRuntime + "\",pAdxSol=\"" + pAdxSol + "\"]");

			string strServerRun = pCompRuntime.ServerName;
			string strPath = pCompRuntime.Path;

			string strPort = pCompRuntime.dictionnaryGet("runtime.adxd.adxport").Trim();

			Frm_Sessions frmSession = new Frm_Sessions(pAdxSol, strServerRun, strPort, strPath, this, this._cfgConfig);
			frmSession.chargeListeUtilisateurs();
			// ShowDialog blocks until the form is dismissed, and Close follows.
			frmSession.ShowDialog();
			frmSession.Close();
		}

		/// <summary>
		///		Check Solution Name against special characters and maxlentgh
		/// </summary>
		public bool checkSolutionName(string pstrSolutionNameForChecking, Config pConfig)
		{
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[pstrSolutionNameForChecking=\"" + pstrSolutionNameForChecking + "\",pConfig=\"" + pConfig.CONFIGNAME + "\"]");

			// False unless the name passes both checks. Each outcome is logged and written to the
			// caller's MODULETRACE.
			bool bolReturn = false;
			
			// Leading or trailing spaces fail the check outright rather than being trimmed, so "
			// PROD" is rejected even though "PROD" would pass.
			if (pstrSolutionNameForChecking != null && pstrSolutionNameForChecking.Trim() != "" && pstrSolutionNameForChecking.Trim() == pstrSolutionNameForChecking)
			{
				// A name passes if it equals the reserved admin solution name, or has at most 20
				// characters drawn only from upper-case A-Z, digits and underscore. Lower case
				// fails, so "prod" is rejected while "PROD_01" is accepted.
				if (pstrSolutionNameForChecking == ConfigCST.CST_INSTALL_SOLUTION_ADXADMIN || (pstrSolutionNameForChecking.Length <= 20 && !Regex.IsMatch(pstrSolutionNameForChecking, "[^A-Z0-9_]")))
				{
					bolReturn = true;
					if(log.IsDebugEnabled) log.Debug("Solution name checking succeeded !");
					pConfig.MODULETRACE.debug("Solution name checking succeeded !");
				}
				else
				{
					// A name with more than 20 characters, or with any character outside A-Z, 0-9
					// and underscore, ends here.
					if(log.IsWarnEnabled) log.Warn("Solution name does not match or exceed maxlentgh !");
					pConfig.MODULETRACE.warning("Solution name does not match or exceed maxlentgh !");
				}
			}
			else
			{
				// Null, empty and all-space names, as well as names with leading or trailing
				// spaces, end here.
				if(log.IsWarnEnabled) log.Warn("Solution name is null or contains (only) spaces !");
				pConfig.MODULETRACE.warning("Solution name is null or contains (only) spaces !");
			}

			return bolReturn;
		}

		/// <summary>
		///		Check if pstrPort is registered on machine
		/// </summary>
		public virtual string verifRuntime(IAdxSolution pAdxSolution, string pstrPort, IAdxComponent pcompRuntime, Serveur psrvRun)
		{
			
			
			// The service account is read from the runtime's dictionary. The checks below run in
			// order and return the first failure as localized text, or CST_RESPONSE_OK when all of
			// them pass.
			string strUserName = pcompRuntime.dictionnaryGet("runtime.login.adxserviceusr");
			string strPassword = pcompRuntime.dictionnaryGet("runtime.login.adxservicepwd");
			
			if (strUserName == "")
			{
				return this._textHelper.getText("errUserNameRequire");
			}
			
			// LocalSystem, compared without regard to case, is the only account allowed an empty
			// password.
			if (strUserName.ToLower() != "localsystem" && strPassword == "")
			{
				return this._textHelper.getText("errPwdRequire");
			}

			// A runtime on a different host from the database must have a database client path.
			if(Serveur.getFullHostName(pcompRuntime.ServerName, this._cfgConfig) != Serveur.getFullHostName(pAdxSolution.ComponentDatabase.ServerName, this._cfgConfig) && pcompRuntime.dictionnaryGet("runtime.odbc.dbhome") == "")
			{
				return this._textHelper.getText("errSGBDPathRequire");
			}

			// forcedblink set to True also requires a database client path, whichever hosts are
			// involved. An empty or absent value skips this check.
			if (pcompRuntime.dictionnaryGet("runtime.odbc.forcedblink") != null && pcompRuntime.dictionnaryGet("runtime.odbc.forcedblink") != "" && bool.Parse(pcompRuntime.dictionnaryGet("runtime.odbc.forcedblink")) && pcompRuntime.dictionnaryGet("runtime.odbc.dbhome") == "")
			{
				return this._textHelper.getText("errSGBDPathRequire");
			}

			string strPortZone = pstrPort;
			string compRunType = pcompRuntime.Type;

			if (compRunType != "FULL" && strPortZone == "")
			{
				return this._textHelper.getText("errAdxPortRequired");
			}

			// A FULL runtime is checked against the main runtime's port, not against the port it
			// was given. Every other runtime type must be given a port.
			if (compRunType == "FULL")
			{
				// For FULL, strPortZone becomes the main runtime's port and replaces any port
				// given.
				IAdxComponent compMainRuntime = pAdxSolution.ComponentRuntimeMain;
				strPortZone = compMainRuntime.dictionnaryGet("runtime.adxd.adxport");
			}
			// The port check runs before the account check, so a taken port is reported even when
			// the account is also wrong.
			string response = this.verifRuntimePortAvailable(strPortZone, pcompRuntime, psrvRun);
			if (response != AdxServeur.CST_RESPONSE_OK)
			{
				return response;
			}

			// Account credentials are checked by opening an admin connection with them.
			// LocalSystem needs no password and is not checked.
			if (strUserName.ToLower() != "localsystem")
			{
				// The connection goes to the runtime host's admin port but logs in with the
				// service account.
				AdxAdmin adxAdmin = new AdxAdmin(psrvRun.getHostName(), psrvRun.getPort(), strUserName, strPassword, this._cfgConfig);
				response = adxAdmin.connect();
				if (response != AdxServeur.CST_RESPONSE_OK)
				{
					adxAdmin.close();
					return this._textHelper.getText("errIncorrectUser") + "\r\n"  + strUserName + "/" + strPassword;
				}
				adxAdmin.close();
			}
			return AdxServeur.CST_RESPONSE_OK;
		}

		/// <summary>
		///		Check if pstrPort is registered on machine
		/// </summary>
		public virtual string verifRuntimePortAvailable(string pstrPort, IAdxComponent pcompRuntime, Serveur psrvRun)
		{
			string compRunType = pcompRuntime.Type;
			string strCompName = pcompRuntime.Name;
			// The admin connection uses the server's stored credentials and serves both the
			// services file read and the install read.
			AdxAdmin adxAdmin = new AdxAdmin(psrvRun.getHostName(), psrvRun.getPort(), psrvRun.getUser(), psrvRun.getPwd(), this._cfgConfig);
			string response = adxAdmin.connect();
			if (response != AdxServeur.CST_RESPONSE_OK)
			{
				return response;
			}
			byte[] arr;
			// Unix default path. On other platforms it is replaced below.
			string strServicePath = "/etc/services";
			if (adxAdmin.PlateForm != ConfigCST.CST_UNIX)
			{
				// On Windows the services file is found under the WINDIR path reported by the
				// host.
				string sRead = adxAdmin.AdxdWhatCli.AskWhat("WINDIR");
				strServicePath = sRead + "\\system32\\drivers\\etc\\Services";
			}
			// The services file is fetched as bytes through the admin's SadFsq client.
			response = (adxAdmin.AdxSadfsqCli).getFile(strServicePath, out arr);
			if (response != AdxServeur.CST_RESPONSE_OK)
			{
				adxAdmin.close();
				return response;
			}
			// The StreamReader detects the encoding from a byte order mark when one is present.
			using (StreamReader sr = new StreamReader(new MemoryStream(arr), true))
			{
				string s;
				while ((s = sr.ReadLine()) != null)
				{
					s = s.Trim();
					// Lines split on white space with empty entries dropped. For port 1801, "RUN1
					// 1801/tcp" conflicts unless RUN1 is this component's name, and "RUN1
					// 18010/tcp" does not match because the slash must follow the port at once. A
					// line like "#RUN1 1801/tcp" also matches.
					string[] sSep = s.Split((char[]) null, StringSplitOptions.RemoveEmptyEntries);
					// A services line reads "name port/protocol": the second field starts with the
					// port followed by "/". Any such entry whose service name differs from this
					// component counts as a conflict.
					if (sSep.Length > 1 && sSep[1].StartsWith(pstrPort + "/"))
					{
						if (sSep[0] != strCompName)
						{
							adxAdmin.close();
							return this._textHelper.getText("errPortExist");
						}
					}
				}
			}
			// adxinstalls.xml is looked for under the admin's adx directory with the platform's
			// own existence check. Without it, only the services file is checked.
			if (adxAdmin.PlateForm == ConfigCST.CST_UNIX)
				response = (adxAdmin.AdxSadfsqCli).isFileExistUnix(adxAdmin.getAdxDir() + "/inst/adxinstalls.xml");
			else
				response = (adxAdmin.AdxSadfsqCli).isFileExistDos(adxAdmin.getAdxDir() + "\\inst\\adxinstalls.xml");

			if (response == AdxServeur.CST_RESPONSE_OK)
			{
				CAdxInstall cAdx = null;
				response = adxAdmin.getAdxInstall(out cAdx);
				if (response != AdxServeur.CST_RESPONSE_OK)
				{
					adxAdmin.close();
					return response;
				}
				// Ports are compared as exact strings, so "1801" and " 1801" differ.
				foreach (IAdxComponent component in cAdx.Components)
				{
					if (component.Family == "RUNTIME")
					{
						// The component's own installed entry is skipped, so re-checking an
						// existing runtime does not clash with itself.
						if (component.Name == strCompName && component.Type == compRunType)
							continue;
						if (pstrPort == component.dictionnaryGet("runtime.adxd.adxport"))
						{
							adxAdmin.close();
							return this._textHelper.getText("errPortExist");
						}
					}
				}
			}
			// Reached only when neither source shows the port as taken.
			adxAdmin.close();
			return AdxServeur.CST_RESPONSE_OK;
		}

		/// <summary>
		///		Copy and resolve variables in Solution on another host
		/// </summary>
		public int createSolutionFromTarget(IAdxSolution padxsolTargetSolution){
			if (log.IsInfoEnabled) log.Info(System.Reflection.MethodBase.GetCurrentMethod().Name);
			if (log.IsDebugEnabled)
				log.Debug("[padxsolTargetSolution=\"" + padxsolTargetSolution + "\"]");

			// Results are integer codes: 0 on success, 61 when the name already exists in the
			// console, 69 when a component has no host, 21 when a host cannot be reached or read,
			// 19 when a component is absent from its host install, 28 for a non-IDLE component or
			// a name already on the host, and 27 when the host list or solution file cannot be
			// written.
			string strForce = null;
			string response = null;

			// Importing a solution that already exists in the console is refused with code 61,
			// unless force-import is set to YES, ON or TRUE.
			if(this.ModuleSolution.CAdxSolutionList.Contains(padxsolTargetSolution.Name))
			{
				// The force-import value is compared upper-cased, so yes, On and TRUE all let the
				// import go on.
				strForce = this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(SolutionCST.CST_MODULE_SOLUTION_FORCEIMPORT_ENABLED_KEY));
				if (strForce != null)
					strForce = strForce.ToUpper();
				if(strForce != "YES" && strForce != "ON" && strForce != "TRUE"){
					if(log.IsFatalEnabled) log.Fatal("Solution already exists in console !");
					this._cfgConfig.MODULETRACE.fatal("Solution already exists in console !");
					return 61;
				}
				else{
					if(log.IsWarnEnabled) log.Warn("Solution already exists in console !");
					this._cfgConfig.MODULETRACE.warning("Solution already exists in console !");
				}
			}

			// A fresh CAdxSolution is built from the target's definition, and the components are
			// then placed on it one by one below.
			CAdxSolution padxSol = new CAdxSolution(padxsolTargetSolution.toXmlDef(), this._cfgConfig);

			foreach(IAdxComponent comp in padxsolTargetSolution.Components){
				
				IAdxComponent cAdx = null;

				// Components not configured by hand are replaced by the matching entry in their
				// own host's install, with the server name reset to the host's resolved name.
				if(!comp.dictionnaryContainsKey(SolutionCST.CST_COMPONENT_DATABASE_MANUALCONF_KEY) || !Boolean.Parse(comp.dictionnaryGet(SolutionCST.CST_COMPONENT_DATABASE_MANUALCONF_KEY))){
				
					// A component whose server name nullOrValue maps to null stops creation with
					// 69.
					string strServer = this.nullOrValue(comp.ServerName);
					if(strServer == null){
						if(log.IsFatalEnabled) log.Fatal("Component host not provided ! - " + comp.Name);
						this._cfgConfig.MODULETRACE.fatal("Solution main host not provided ! - " + comp.Name);
						return 69;
					}
					// The server name is turned into its full host name before the connection is
					// made.
					strServer = Serveur.getFullHostName(strServer, this._cfgConfig);

					Serveur srvToInstall = ServeurProvider.getServeur(strServer, this._cfgConfig);
					AdxAdmin admn = new AdxAdmin(srvToInstall, this._cfgConfig);
					response = admn.connect();
					if(response != AdxServeur.CST_RESPONSE_OK){
						if(log.IsFatalEnabled) log.Fatal("Could not connect to host ! - " + comp.Name);
						this._cfgConfig.MODULETRACE.fatal("Could not connect to host ! - " + comp.Name);
						return 21;
					}

					CAdxInstall padxInsSolPokTargetTmp = null;
					// The host's install is read. A failure returns 21.
					response = admn.getAdxInstall(out padxInsSolPokTargetTmp);

					if(response != AdxServeur.CST_RESPONSE_OK){
						if(log.IsFatalEnabled) log.Fatal("Host not provided ! - " + comp.Name);
						this._cfgConfig.MODULETRACE.fatal("Host not provided ! - " + comp.Name);
						return 21;
					}
					// The first install entry with the same name, family and type takes the place
					// of the target's component.
					foreach (IAdxComponent tmpComp in padxInsSolPokTargetTmp.Components)
					{
						if(tmpComp.Name == comp.Name && tmpComp.Family == comp.Family && tmpComp.Type == comp.Type){
							cAdx = tmpComp;
							break;
						}
					}

					if(cAdx == null){
						if(log.IsFatalEnabled) log.Fatal("Component not found on host ! - " + comp.Name);
						this._cfgConfig.MODULETRACE.fatal("Component not found on host ! - " + comp.Name);
						return 19;
					}

					// The install component gets the admin connection's host name as ServerName.
					cAdx.ServerName = admn.getHostName();
					admn.close();
					
				}
				else
					cAdx = comp;

				// Components of any other family are skipped and not logged as added. Any
				// APPLICATION or RUNTIME component that is not IDLE stops creation with code 28,
				// unless application reuse is enabled, which only covers APPLICATION.
				switch(cAdx.Family){

					case "DATABASE":
						// DATABASE components are placed without any status check.
						padxSol.ComponentDatabase = cAdx;
						break;
					case "APPLICATION":
						// Read upper-cased like the other switches. Only TRUE, ON and YES let a
						// non-IDLE application through.
						strForce = this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(SolutionCST.CST_MODULE_APPLICATION_REUSE_ENABLED_KEY));
						if (strForce != null)
							strForce = strForce.ToUpper();
						if(cAdx.Status != CAdxComponentStatus.IDLE){
							if(strForce == "TRUE" || strForce == "ON" || strForce == "YES"){
								if(log.IsWarnEnabled) log.Warn("Application component is not IDLE ! - " + comp.Name);
								this._cfgConfig.MODULETRACE.warning("Application component is not IDLE ! - " + comp.Name);
							}
							else{
								if(log.IsFatalEnabled) log.Fatal("Application component is not IDLE ! - " + comp.Name);
								this._cfgConfig.MODULETRACE.fatal("Application component is not IDLE ! - " + comp.Name);
								return 28;
							}
						}
						// The application is placed even when reuse lets a non-IDLE one through.
						padxSol.ComponentApplication = cAdx;
						break;
					case "RUNTIME":
						if(cAdx.Status != CAdxComponentStatus.IDLE){
							if(log.IsFatalEnabled) log.Fatal("Runtime component is not IDLE ! - " + comp.Name);
							this._cfgConfig.MODULETRACE.fatal("Runtime component is not IDLE ! - " + comp.Name);
							return 28;
						}
						// A MAIN runtime becomes the main runtime, and any other runtime type goes
						// into Components.
						if(cAdx.Type == "MAIN")
							padxSol.ComponentRuntimeMain = cAdx;
						else
							padxSol.Components.Add(cAdx);
						break;
					default:
						// continue skips the added-component log for families outside the three
						// handled.
						continue;
				}
				
				if(log.IsInfoEnabled) log.Info("Component added to Solution : " + comp.Name);
				this._cfgConfig.MODULETRACE.info("Component added to Solution : " + comp.Name);
			}

			if(log.IsInfoEnabled) log.Info("Updating solution file on host - " + padxSol.Server);
			this._cfgConfig.MODULETRACE.info("Updating solution file on host - " + padxSol.Server);
			// The solution's Server comes from the target definition and is turned into its full
			// host name.
			Serveur srv = ServeurProvider.getServeur(Serveur.getFullHostName(padxSol.Server, this._cfgConfig), this._cfgConfig);
			AdxAdmin adm = new AdxAdmin(srv, this._cfgConfig);
			response = adm.connect();
			if(response != AdxServeur.CST_RESPONSE_OK){
				if(log.IsFatalEnabled) log.Fatal("Could not connect to host ! - " + padxSol.Server);
				this._cfgConfig.MODULETRACE.fatal("Could not connect to host ! - " + padxSol.Server);
				return 21;
			}
			CAdxSolutionList padxInsSolPokTargetTmp2 = null;
			response = adm.getListSolution(out padxInsSolPokTargetTmp2);
			if(response != AdxServeur.CST_RESPONSE_OK){
				if(log.IsFatalEnabled) log.Fatal("Could not get solution list from host ! - " + padxSol.Server);
				this._cfgConfig.MODULETRACE.fatal("Could not get solution list from host ! - " + padxSol.Server);
				adm.close();
				return 21;
			}
			// An existing entry on the host is replaced only when force-create is enabled.
			// Otherwise creation stops with code 28.
			if(padxInsSolPokTargetTmp2.Contains(padxSol.Name)){
				strForce = this._cfgConfig.getValue(this._cfgConfig.getModuleParameter(SolutionCST.CST_MODULE_SOLUTION_FORCECREATE_ENABLED_KEY));
				if (strForce != null)
					strForce = strForce.ToUpper();
				if(strForce == "ON" || strForce == "TRUE" || strForce == "YES"){
					if(log.IsWarnEnabled) log.Warn("Solution already exist on host ! overwriting mode on - " + padxSol.Name);
					this._cfgConfig.MODULETRACE.warning("Solution already exist on host ! overwriting mode on - " + padxSol.Name);
					// With force-create on, the old entry is removed so the Add below does not
					// meet the same key twice.
					padxInsSolPokTargetTmp2.Remove(padxSol.Name);
				}
				else{
					if(log.IsFatalEnabled) log.Fatal("Solution already exist on host ! - " + padxSol.Name);
					this._cfgConfig.MODULETRACE.fatal("Solution already exist on host ! - " + padxSol.Name);
					adm.close();
					return 28;
				}
			}
			// The new solution is added under its own name, and the whole list is written back.
			padxInsSolPokTargetTmp2.Add(padxSol.Name, padxSol);
			response = adm.setListSolution(padxInsSolPokTargetTmp2);
			if(response != AdxServeur.CST_RESPONSE_OK){
				if(log.IsFatalEnabled) log.Fatal("Could not update solution list on host ! - " + padxSol.Server);
				this._cfgConfig.MODULETRACE.fatal("Could not update solution list on host ! - " + padxSol.Server);
				return 27;
			}
			// The host list is written before the solution files. A failure here leaves the new
			// list entry on the host.
			if(!this.saveSolution(padxSol, false, this._cfgConfig)){
				if(log.IsFatalEnabled) log.Fatal("Could not update solution file on host ! - " + padxSol.Server);
				this._cfgConfig.MODULETRACE.fatal("Could not update solution file on host ! - " + padxSol.Server);
				adm.close();
				return 27;
			}
			// The console list is keyed by the target solution name, and any earlier entry under
			// that name is replaced.
			if(this.ModuleSolution.getSolutionList().Contains(padxsolTargetSolution.Name))
				this.ModuleSolution.getSolutionList().Remove(padxsolTargetSolution.Name);
			this.ModuleSolution.getSolutionList().Add(padxsolTargetSolution.Name, padxSol);
			// saveSolutions persists the console list after the replacement.
			this.ModuleSolution.saveSolutions();
			adm.close();
			// Code 0 is returned only after the host list, the solution files and the console list
			// have all been updated.
			return 0;
		}
	}
}
