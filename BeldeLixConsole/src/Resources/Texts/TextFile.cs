using System;
using System.IO;

using BeldeLix.Console.Resources.Configuration;


namespace BeldeLix.Console.Resources.Texts
{
	public abstract class TextReader : IText, System.IDisposable
	{
        private string	_strLang=null;
        #region Interface Implementation

        /// <summary>
        /// Récupère le label du texte du couple <code>{pstrLabel, pstrTextId}</code>
        /// </summary>
        /// <param name="pstrTextId">Identifiant d'un couple {pstrLabel, pstrTextId}</param>
        /// <returns>pstrLabel</returns>
		public abstract string getText(string pstrTextId);

		/// <summary>
		/// Renvoi la langue de travail 
		/// </summary>
		/// <returns>string : la langue en cours de travail</returns>
        public string getLang() 
		{
			return _strLang;
		}

        /// <summary>
        /// Change la langue de travail 
        /// </summary>
        /// <param name="pstrLang">Nouvelle langue</param>
        /// <returns>bool : Vrai si opération correctement effectuer</returns>
        public bool setLang(string pstrLang) 
		{
			// The first call only opens. Later calls close the current source first and keep the
			// previous language if closing fails.
			if (_strLang != null)
			{
                Config.GLOBALTRACE.debug(String.Format("Asking to change lang from \"{0}\" to \"{1}\"", getLang(), pstrLang));
                if (close())
                {
                    Config.GLOBALTRACE.info(String.Format("Change lang to {0}", pstrLang));
                    // The language is set before open() so that the new language is loaded. If
                    // open() fails, the new language stays set anyway.
                    _strLang = pstrLang;
                    return(open());
                } 
                else 
                {
                    return false;
                }
			} 
			else 
			{
                _strLang = pstrLang;
                return open();
			}
		}

		#endregion

        /// <summary>
        /// Retourne le texte par défaut d'un identifiant non trouvé.
        /// </summary>
        protected string getNotFoundText(string pstrTextId) 
        {
            if (pstrTextId == null) 
            {
                throw(new System.ArgumentNullException());
            }
            // An unknown id is returned with a leading "@". For example, "title" gives "@title".
            return "@"+pstrTextId;
        }


        protected abstract bool close();
        protected abstract bool open();


        #region ==================================================== | Implementation (Disposable)
        /// <summary>
        /// Ferme l'accès à la source de Texts
        /// </summary>
        public void Dispose()
        {
            // Dispose only closes the source, and the result of close() is ignored.
            close();
        }

        #endregion
	}


    public abstract class FileText : TextReader, IReloadable
	{
        #region ==================================================== | Members
		private string	_strFilename;
		private DateTime _dtFileTimestamp;
        #endregion



        #region Interface Implementation
        protected void setFilename(string pstrFilename) 
		{
            _strFilename = pstrFilename;
		}
        protected string getFilename() 
		{
			return _strFilename;
		}

        /// <summary>
        /// Recharge la source de Text si elle a changé
        /// et récupère le libelle pour un identifiant de texte donné
        /// </summary>
        /// <param name="pstrTextId">identifiant du Text</param>
        /// <returns>le libelle du texte</returns>
        public override string getText(string pstrTextId)
		{
			if (pstrTextId == null) 
			{
				throw(new System.ArgumentNullException());
			}
			// Any difference in write time, earlier or later, triggers a reload before the lookup.
			if (hasChanged()) 
			{
				reload();
			}
            return findText(pstrTextId);
		}
        public bool reload() 
		{
            Config.GLOBALTRACE.debug(String.Format("Asking to reload Text source @filename='{0}'",getFilename()));
			// Releases before loading, and load() is skipped if release() fails.
			return release()&&load();
		}

        /// <summary>
        /// Teste si la source a changé
        /// </summary>
        /// <returns>Vrai si date de modification de la source a changé</returns>
        public bool hasChanged() 
		{
			// The timestamp starts at the default DateTime, so the source counts as changed until
			// open() has succeeded once.
			if (DateTime.Compare(_dtFileTimestamp, System.IO.File.GetLastWriteTime(getFilename())) != 0) 
			{
                Config.GLOBALTRACE.debug(String.Format("Text source @filename='{0}' has changed",getFilename()));
				return true;
			}
			return false;
		}

        protected override bool close()
        {
            Config.GLOBALTRACE.debug(String.Format("Asking to close Text source @filename='{0}'",getFilename()));
            return release();
        }

        protected override bool open()
        {
            Config.GLOBALTRACE.debug(String.Format("Asking to load Text source @filename='{0}'",getFilename()));
            if (load()) 
            {
                // The timestamp is recorded only after a successful load, so a failed load is
                // retried as changed.
                _dtFileTimestamp = System.IO.File.GetLastWriteTime(getFilename());
                return true;
            } 
            else 
            {
                return false;
            }
        }

        #endregion

        #region ==================================================== | Abstract methods

        abstract protected string findText(string pstrTextId);

        abstract protected bool load();

        abstract protected bool release();

        #endregion
	}
}
