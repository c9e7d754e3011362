/*
 * Presents the known servers as a sorted list of scope elements and rebuilds the module's menu and
 * toolbars to match whether one of them is selected. createElements reads the cached server names
 * from ServeurProvider, turns each into an element tagged with its name, and wires its select and
 * double-click events to elem_Selectionned. elem_Selectionned stores the selection and calls
 * initMenu. initMenu offers the per-server edit, list, temp-folder and purge commands only when a
 * server is selected, and those commands hand the selected name to the AdxAdminCtrl. The new and
 * delete commands write the account set back through ServeurProvider and then call createElements,
 * so the list follows the change.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using log4net;

using BeldeLix.Console.Comm;
using BeldeLix.Console.Comm.Client;
using BeldeLix.Console.CommonControls;
using BeldeLix.Console.Modules;
using BeldeLix.Console.Resources;
using BeldeLix.Console.Resources.Configuration;
using BeldeLix.Console.Resources.Help;
using BeldeLix.Console.AdxAdmin.ResultPanes;
using BeldeLix.Console.Resources.Texts;
using BeldeLix.Console.Traces;

namespace BeldeLix.Console.AdxAdmin
{
	public class AdxAdminScopePane : CModuleScopePane
	{
        /// <summary>
        /// Each member logs its own name at Info level. The constructor, the setters and the
        /// element handlers also log their argument at Debug level, so these level checks avoid
        /// building strings that would not be written.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        /// --------------------------------------------------------------------
        /// Champ(s) ou attribut(s) privé(s)
        /// --------------------------------------------------------------------
        private Config _cfgConfig = null;

        #region interface IText

        /// <summary>
        /// Gestion textes
        /// </summary>
        private IText _consoleTextHelper = null;

        #endregion

        #region interface ITrace

        /// <summary>
        /// Gestion trace
        /// </summary>
        private ITrace _consoleTraceHelper = null;

        #endregion

        /// <summary>
        /// Controller that loads the result panes. The four per-server menu handlers call it
        /// directly, so it must be assigned through the AdxAdminCtrl property before any of those
        /// commands is clicked.
        /// </summary>
        private AdxAdminCtrl _adxadminCtrl = null;

        /// <summary>
        /// Maps each server name to its scope element. createElements builds a whole new list and
        /// swaps it in; SortedList keeps the keys ordered by the default comparer.
        /// </summary>
        private SortedList _lstAdxAdminElements = new SortedList();

        /// --------------------------------------------------------------------
        /// Constructeur(s) de la classe
        /// --------------------------------------------------------------------
        public AdxAdminScopePane(Config pConfig)
		{
            if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }
            // pConfig is dereferenced here only when Debug logging is on, but the lines below use
            // it unconditionally.
            if (log.IsDebugEnabled) { log.Debug("[pConfig=\"" + pConfig.CONFIGNAME + "\"]"); }

            _cfgConfig = pConfig;

            // The text helper is fetched once here and supplies every label and tooltip that
            // initMenu builds on each call.
            _consoleTextHelper = RessourceHelper.getText(_cfgConfig);
            _consoleTraceHelper = pConfig.MODULETRACE;
        }

        /// --------------------------------------------------------------------
        /// Propriété(s)
        /// --------------------------------------------------------------------
        public override IModule Module
        {
            get            
            {
                if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }

                return base.Module;
            }
            set            
            {
                if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }
                if (log.IsDebugEnabled) { log.Debug("[value=\"" + value + "\"]"); }

                // The base module is stored before initMenu runs because initMenu reads it back
                // through ModuleAdxAdmin to set the module menu and toolbar; as a result,
                // assigning a module always rebuilds them.
                base.Module = value;

                initMenu();
            }
        }

        public ModuleAdxAdmin ModuleAdxAdmin
        {
            get            
            {
                if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }

                // Explicit cast: a module of another type throws InvalidCastException here, while
                // a null module comes back as null.
                return (ModuleAdxAdmin)Module;
            }
            set            
            {
                if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }
                if (log.IsDebugEnabled) { log.Debug("[value=\"" + value + "\"]"); }

                // This goes through the Module setter, so assigning here also rebuilds the menus.
                Module = value;
            }
        }

        public virtual AdxAdminCtrl AdxAdminCtrl
        {
            get            
            {
                if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }

                return _adxadminCtrl;
            }
            set            
            {
                if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }
                if (log.IsDebugEnabled) { log.Debug("[value=\"" + value + "\"]"); }

                _adxadminCtrl = value;
            }
        }

        /// --------------------------------------------------------------------
        /// Méthode(s) ou fonction(s) publique(s)
        /// --------------------------------------------------------------------
        public void initMenu()
        {
            // Every button and menu entry is created anew on each call, and one of two layouts is
            // chosen by whether a scope element is selected. The method runs when the module is
            // assigned and after each selection.
            if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }

            CToolBarButton btnNewAdxAdmin = new CToolBarButton(
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "newadxadmin16.ico", _cfgConfig),
                new EventHandler(NewAdxAdmin)
            );

            btnNewAdxAdmin.ToolTipText = _consoleTextHelper.getText("tipAddAdxAdmin");
            btnNewAdxAdmin.Text = _consoleTextHelper.getText("btnAddAdxAdmin");

            CToolBarButton btnAdxAdminDel = new CToolBarButton(
                 (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "deladxadmin16.ico", _cfgConfig),
                new EventHandler(DelAdxAdmin)
            );

            btnAdxAdminDel.ToolTipText = _consoleTextHelper.getText("tipDelAdxAdmin");
            btnAdxAdminDel.Text = _consoleTextHelper.getText("btnAdxAdminDel");


            // The 24-pixel scope buttons share the NewAdxAdmin and DelAdxAdmin handlers with the
            // menu entries, so each command behaves the same from either control.
            CToolBarButton ScopeBtnNewAdxAdmin = new CToolBarButton(
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "adxadmin24add.ico", _cfgConfig),
                new EventHandler(NewAdxAdmin)
                );

            ScopeBtnNewAdxAdmin.ToolTipText = _consoleTextHelper.getText("tipAddAdxAdmin");
            ScopeBtnNewAdxAdmin.Text = _consoleTextHelper.getText("btnAddAdxAdmin");

            CToolBarButton ScopeBtnAdxAdminDel = new CToolBarButton(
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "adxadmin24del.ico", _cfgConfig),
                new EventHandler(DelAdxAdmin)
                );

            ScopeBtnAdxAdminDel.ToolTipText = _consoleTextHelper.getText("tipDelAdxAdmin");
            ScopeBtnAdxAdminDel.Text = _consoleTextHelper.getText("btnAdxAdminDel");


            CToolBarButton ScopeBtnAdxAdminSep4 = new CToolBarButton();
            ScopeBtnAdxAdminSep4.Separator = true;

            CToolBarButton ScopeBtnAdxAdminRefresh = new CToolBarButton(
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig),
                new EventHandler(RefreshAdxAdmin)
            );

            ScopeBtnAdxAdminRefresh.ToolTipText = _consoleTextHelper.getText("tipRefreshAdxAdmin");

            CToolBarButton ScopeBtnAdxAdminSep6 = new CToolBarButton();
            ScopeBtnAdxAdminSep6.Separator = true;

            CToolBarButton ScopeBtnAdxAdminHelp = new CToolBarButton(
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "help16.ico", _cfgConfig),
                new EventHandler(HelpAdxAdmin)
            );

            ScopeBtnAdxAdminHelp.ToolTipText = _consoleTextHelper.getText("tipHelpAdxAdmin");
            
            CMenuEntry mnuNewAdxAdmin = new CMenuEntry(_consoleTextHelper.getText("mnuNewAdxAdmin"),
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "deladxadmin16.ico", _cfgConfig),
                new EventHandler(NewAdxAdmin)
            );

            CMenuEntry mnuSupprAdxAdmin = new CMenuEntry(_consoleTextHelper.getText("mnuSupprAdxAdmin"),
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "deladxadmin16.ico", _cfgConfig),
                new EventHandler(DelAdxAdmin)
            );

            // seperator1 is placed in both layouts below, always between the account commands and
            // refresh.
            CMenuEntry seperator1 = new CMenuEntry();
            seperator1.Separator = true;

            CMenuEntry mnuAdxAdminRefresh = new CMenuEntry(_consoleTextHelper.getText("mnuRefreshAdxAdmin"),
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "refresh16.ico", _cfgConfig),
                new EventHandler(RefreshAdxAdmin)
            );

            // The children given here are replaced in both branches below: new server always, delete
            // and the per-server entries with a selection.
            CMenuEntry menuRoot = new CMenuEntry(_module.ModuleText,
                                        new CMenuEntry[] {
                                             mnuNewAdxAdmin,
                                             mnuSupprAdxAdmin,
                                             seperator1,
                                             mnuAdxAdminRefresh
                                          });

            // Selected layout: the per-server commands are built only in this branch, so they
            // can't be reached without a server name to pass to the controller.
            if (this.getSelectedElement() != null) {
                this.getSelectedElement();

                // Each per-server command gets a menu entry and a toolbar button on the same
                // handler, except purge, which has only a menu entry.
                CMenuEntry mnuAdxInstallEdit = new CMenuEntry(_consoleTextHelper.getText("mnuAdxInstallEdit"),
                (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "modadx32.ico", _cfgConfig),
                   new EventHandler(menuAdxInstallEdit_Clicked)
                );

                CToolBarButton btnAdxInstallEdit = new CToolBarButton(
                    (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "modadx32.ico", _cfgConfig),
                    new EventHandler(menuAdxInstallEdit_Clicked)
                );

                btnAdxInstallEdit.ToolTipText = _consoleTextHelper.getText("tbcAdxInstallEdit");
                btnAdxInstallEdit.Text = _consoleTextHelper.getText("btnAdxInstallEdit");

                CMenuEntry mnuAdxLstSolEdit = new CMenuEntry(_consoleTextHelper.getText("mnuAdxLstSolEdit"),
                    (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "lstsol32.ico", _cfgConfig),
                    new EventHandler(menuAdxLstSolsEdit_Clicked)
                );

                CToolBarButton btnAdxLstSolEdit = new CToolBarButton(
                    (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "lstsol32.ico", _cfgConfig),
                    new EventHandler(menuAdxLstSolsEdit_Clicked)
                );

                btnAdxLstSolEdit.ToolTipText = _consoleTextHelper.getText("tbcAdxLstSolEdit");
                btnAdxLstSolEdit.Text = _consoleTextHelper.getText("btnAdxLstSolEdit");

                CMenuEntry mnuAdxTmpEdit = new CMenuEntry(_consoleTextHelper.getText("mnuAdxTmpEdit"),
                    (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "dirfileview24.ico", _cfgConfig),
                    new EventHandler(menuAdxTmpEdit_Clicked)
                );

                CToolBarButton btnAdxTmpEdit = new CToolBarButton(
                    (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "dirfileview24.ico", _cfgConfig),
                    new EventHandler(menuAdxTmpEdit_Clicked)
                );

                btnAdxTmpEdit.ToolTipText = _consoleTextHelper.getText("tbcAdxTmpEdit");
                btnAdxTmpEdit.Text = _consoleTextHelper.getText("btnAdxTmpEdit");

                CMenuEntry mnuAdxTmpReset = new CMenuEntry(_consoleTextHelper.getText("mnuAdxTmpReset"),
                    (Icon)RessourceHelper.getResource(ResourceTypes.ICON, "deldirfiles24.ico", _cfgConfig),
                    new EventHandler(menuAdxTmpReset_Clicked)
                );

                CMenuEntry seperator2 = new CMenuEntry();
                seperator2.Separator = true;

                CToolBarButton ScopeBtnAdxInstallSep8 = new CToolBarButton();
                ScopeBtnAdxInstallSep8.Separator = true;

                // Per-server commands come first, then seperator2, then the account commands: nine
                // entries in all.
                menuRoot.Childs = new CMenuEntry[]
				  {
					  mnuAdxInstallEdit,
                      mnuAdxLstSolEdit,
                      mnuAdxTmpEdit,
                      mnuAdxTmpReset,
                      seperator2,
					  mnuNewAdxAdmin,
					  mnuSupprAdxAdmin,
					  seperator1,
                      mnuAdxAdminRefresh
				  };

                // While a server is selected, the module toolbar carries only the three per-server
                // edit buttons.
                this.ModuleAdxAdmin.ModuleToolBar = new CToolBarButton[]
				  {
					  btnAdxInstallEdit,
                      btnAdxLstSolEdit,
                      btnAdxTmpEdit
				  };

                // The scope toolbar here includes delete, which the unselected layout leaves out.
                this.ScopeSmallToolBar = new CToolBarButton[]
				  {
					  ScopeBtnNewAdxAdmin,
					  ScopeBtnAdxAdminDel,
					  ScopeBtnAdxAdminSep4,
					  ScopeBtnAdxAdminRefresh,
					  ScopeBtnAdxAdminSep6,
					  ScopeBtnAdxAdminHelp
				  };

                this.ModuleAdxAdmin.ModuleMenu = new CMenuEntry[]
					  {
						  menuRoot
					  };
            }
			 else
			  {
                // Without a selection, the menu drops delete and every per-server entry, leaving
                // new, a separator and refresh.
                menuRoot.Childs = new CMenuEntry[]
				  {
					  mnuNewAdxAdmin,
					  seperator1,
					  mnuAdxAdminRefresh
				  };

				// The module toolbar falls back to refresh, a separator and help; these are the
				// same button instances that the scope toolbar below also holds.
				this.ModuleAdxAdmin.ModuleToolBar = new CToolBarButton[]
				  {
                      ScopeBtnAdxAdminRefresh,
                      ScopeBtnAdxAdminSep6,
                      ScopeBtnAdxAdminHelp
                  };

				// This matches the selected layout's scope toolbar minus delete.
				this.ScopeSmallToolBar = new CToolBarButton[]
				  {
                      ScopeBtnNewAdxAdmin,
                      ScopeBtnAdxAdminSep4,
                      ScopeBtnAdxAdminRefresh,
					  ScopeBtnAdxAdminSep6,
					  ScopeBtnAdxAdminHelp
				  };

				this.ModuleAdxAdmin.ModuleMenu = new CMenuEntry[]
					  {
						  menuRoot
					  };
			  }
        }

        /// <summary>
        /// Rebuilds the scope list from the cached server names. For example, cached names srvB and
        /// srvA give the elements srvA and then srvB, each tagged with its own name.
        /// </summary>
        public void createElements()
		{
            if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }

            /*
            * Gestion selection serveur
            */
            IModuleScopeElement currSelectedElement = getSelectedElement();
			string champElems = null;

            if (currSelectedElement != null)
			  {
				  champElems = (string) currSelectedElement.Tag;
			  }

			/*
			* Récupérer Noms serveur
			*/
			ArrayList vctServers = new ArrayList(ServeurProvider.getCachedServerNameList(_cfgConfig));
			// ArrayList.Sort uses the default comparer, which compares strings by the current
			// culture, so the element order follows that culture.
			vctServers.Sort();

			ArrayList liste = new ArrayList();
			SortedList tmp = new SortedList();
			foreach (string vctServer in vctServers)
			{
				string key = vctServer;

				CModuleScopeElement mdlConfigElem = new CModuleScopeElement(
					key,
					(Icon)RessourceHelper.getResource(ResourceTypes.ICON, "adm16.ico", _cfgConfig)
				);

				// Both events end in elem_Selectionned, so a click or a double-click selects the
				// server and rebuilds the menus; neither opens a pane.
				mdlConfigElem.Select += new CancelEventHandler(elem_Select);
				mdlConfigElem.DoubleClick += new EventHandler(elem_DoubleClick);
				// The Tag holds the server name; every handler below reads the selected server
				// back from it as a string.
				mdlConfigElem.Tag = key;

				// SortedList.Add throws ArgumentException on a repeated name; that aborts the
				// rebuild before the old map is cleared and before Elements changes.
				tmp.Add(key, mdlConfigElem);
				liste.Add(mdlConfigElem);
			}

			/*
			* Clear list content
			*/
			_lstAdxAdminElements.Clear();
			// Because the old list is cleared before being replaced, any other holder of it sees
			// it empty.
			_lstAdxAdminElements = tmp;

			// Setting the elements list for the scope
			this.Elements = (CModuleScopeElement[]) liste.ToArray(typeof(CModuleScopeElement));
        }

        /// <summary>
        /// Event : Boutton nouveau clické
        /// </summary>
        public void NewAdxAdmin(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }

            // The host is asked first; its account then goes through the same form as on the
            // accounts screen, which closes only once the host accepts it.
            string strHost = Microsoft.VisualBasic.Interaction.InputBox(_consoleTextHelper.getText("lblServer"), _consoleTextHelper.getText("mnuNewAdxAdmin"), "", -1, -1).Trim();
            // InputBox returns an empty string on cancel, and with Trim a blank or all-space entry
            // also ends here, so neither touches the accounts.
            if (strHost == "")
            {
                return;
            }
            // The server object for the typed name is what the account form edits and setServeur
            // then stores.
            Serveur srv = ServeurProvider.getServeur(strHost, _cfgConfig);
            AdxAccountForm frmAdxAccount = new AdxAccountForm(srv, _cfgConfig);
            // setServeur and the list rebuild run only when the form returns OK; on any other
            // result the server object is dropped here.
            if (frmAdxAccount.ShowDialog() == DialogResult.OK)
            {
                ServeurProvider.setServeur(srv, _cfgConfig);
                createElements();
            }
        }

        /// <summary>
        /// Event : Boutton efface clické
        /// </summary>
        public void DelAdxAdmin(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }

            // Deletion needs both a selection and setModulePanel(null) returning true. The &&
            // short-circuits, so the panel isn't touched without a selection, and a false result
            // leaves the accounts unchanged.
            IModuleScopeElement tmpElem = getSelectedElement();

			if (tmpElem != null &&
				_console.setModulePanel(null))
			{
				string strKey = (string) tmpElem.Tag;
				// The accounts left are saved as the accounts screen saves them.
				Hashtable tblAccounts = new Hashtable();
				// Every cached name except the selected one is copied into the table, using an
				// exact, case-sensitive comparison. For example, cached A, B and C with B selected
				// saves A and C.
				foreach (string strServer in ServeurProvider.getCachedServerNameList(_cfgConfig))
				{
					if (strServer != strKey)
					{
						// Hashtable.Add throws on a repeated name, which stops the deletion before
						// anything is saved.
						tblAccounts.Add(strServer, ServeurProvider.getServeur(strServer, _cfgConfig));
					}
				}
				// The order matters: the file is saved, the accounts are reloaded from it, and
				// only then is the list rebuilt from the cached names.
				ServeurProvider.saveFile(tblAccounts, _cfgConfig);
				ServeurProvider.reloadAdxAccounts(_cfgConfig);
				createElements();
			}
        }

        /// <summary>
        /// Event : Boutton rafrechir liste clické
        /// </summary>
        public void RefreshAdxAdmin(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }

            // Rebuilds the scope elements from the current cached server names.
            createElements();

            if (SelectedElement != null)
            {
                string key = (string) getSelectedElement().Tag;
            }
        }

        /// <summary>
        /// Event : Boutton aide clické
        /// </summary>
        public void HelpAdxAdmin(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }

            // When the resource lookup returns null, the help command does nothing.
            HelpObject hlpHelpFile = (HelpObject)RessourceHelper.getResource(ResourceTypes.HELP, "ADX_Help_Install.chm", _cfgConfig);
            if (hlpHelpFile != null)
            {
                // A new Button is passed as the control argument, and the index topic is opened.
                hlpHelpFile.ShowHelpTopic(new Button(), "CONSOLE/INDEX.htm");
            }
        }

        private void elem_DoubleClick(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }

            // The sender is the element whose DoubleClick event was wired in createElements, so
            // the cast holds for those elements.
            elem_DoubleClicked((IModuleScopeElement)sender);
        }

        private void elem_DoubleClicked(IModuleScopeElement pElem)
        {
            if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }
            if (log.IsDebugEnabled) { log.Debug("[pElem=\"" + pElem + "\"]"); }

            elem_Selectionned(pElem);
        }

        /// <summary>
        /// The CancelEventArgs is never set to cancel, so every selection goes through.
        /// </summary>
        private void elem_Select(object sender, CancelEventArgs e)
        {
            if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }

            elem_Selectionned((IModuleScopeElement)sender);
        }

        private void elem_Selectionned(IModuleScopeElement pElem)
        {
            if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }
            if (log.IsDebugEnabled) { log.Debug("[pElem=\"" + pElem + "\"]"); }

            // The selection is stored before initMenu runs, because initMenu chooses its layout
            // from the selected element.
            SelectedElement = pElem;
            
            initMenu();
        }

        // Editer l'installation
        private void menuAdxInstallEdit_Clicked(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }

            // Nothing happens without a selection; otherwise the Tag set in createElements
            // supplies the server name for the install-edit pane.
            if (getSelectedElement() != null)
            {
                /*
                 * Recuperation du nom du serveur
                 */
                string strKeySrv = (string)getSelectedElement().Tag;

                _adxadminCtrl.loadAdxInstallEditResultPane(strKeySrv);
            }
        }

        // Editer les listes solicitées
        private void menuAdxLstSolsEdit_Clicked(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }

            // Same pattern as install edit: the selected element's Tag gives the server name, here
            // passed for the list editing pane.
            if (getSelectedElement() != null)
            {
                /*
                 * Recuperation du nom du serveur
                 */
                string strKeySrv = (string)getSelectedElement().Tag;

                _adxadminCtrl.loadAdxLstSolsEditResultPane(strKeySrv);
            }
        }

        // Edite les répertoires sauvegardés sur le client
        private void menuAdxTmpEdit_Clicked(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }

            // Reached from both the menu entry and the toolbar button of the selected layout; the
            // server name comes from the selected element's Tag.
            if (getSelectedElement() != null)
            {
                /*
                 * Recuperation du nom du serveur
                 */
                string strKeySrv = (string)getSelectedElement().Tag;

                _adxadminCtrl.loadAdxTmpEditResultPane(strKeySrv);
            }
        }

        // Purge les répertoires clients
        private void menuAdxTmpReset_Clicked(object sender, EventArgs e)
        {
            if (log.IsInfoEnabled) { log.Info(MethodInfo.GetCurrentMethod().Name); }

            // Only the menu entry built in the selected layout reaches this handler, since purge
            // has no toolbar button.
            if (getSelectedElement() != null)
            {
                /*
                 * Recuperation du nom du serveur
                 */
                string strKeySrv = (string)getSelectedElement().Tag;

                _adxadminCtrl.loadAdxTmpDirResetResultPane(strKeySrv);
            }
        }
    }
}
