using System;
using BeldeLix.Console.Resources.Configuration;

namespace BeldeLix.Console.Traces
{
    /// <summary>
    /// Constantes de Trace
    /// </summary>
    public class TraceCST
    {
        public const string CSTTYPEFILE     = "file";
        public const string CSTTYPECONSOLE  = "console";
        public const string CSTTYPEMEMORY   = "memory";
    }
    /// <summary>
    /// Contrat générique d'une trace
    /// </summary>
    /// <seealso cref="ITrace"/>
    public abstract class Trace : ITrace
    {
        /// <summary>
        /// Levels are spaced by 10 so that log(int, string) can group in-between values into the
        /// nearest lower label.
        /// </summary>
        public static readonly int CSTDEBUGLEVEL    =  0;
        public static readonly int CSTINFOLEVEL     =  10;
        public static readonly int CSTWARNLEVEL     =  20;
        public static readonly int CSTERRORLEVEL    =  30;
        public static readonly int CSTFATALLEVEL    =  40;

        public static readonly int CSTDEFAULTLEVEL  = CSTINFOLEVEL;

        private int _nLevel = CSTINFOLEVEL;


        /// <summary>
        /// Ecrit une message dans l'élément de log
        /// </summary>
        abstract protected bool write(string strMessage);    

        /// <summary>
        /// Retourne le niveau de traces
        /// </summary>
        /// <seealso cref="setLevel"/>
        public int getLevel()
        {
            return _nLevel;
        }
        /// <summary>
        /// Détermine le niveau de trace
        /// </summary>
        /// <param name="pnLevel">Le niveau de trace à utiliser</param>
        /// <seealso cref="getLevel"/>
        public void setLevel(int pnLevel)
        {
            _nLevel = pnLevel;
        }


        /// <summary>
        /// Log une message
        /// </summary>
        /// <seealso cref="write"/>
        protected virtual bool log(string pstrMessage)
        {
            // The global trace writes directly. Any other trace first copies the entry to the
            // global trace, so the global trace never forwards to itself.
            if (this == Config.GLOBALTRACE) {
                return ( write(DateTime.Now.ToString() + " : " + pstrMessage) );
            } else {
                // The copy goes through log(string), so the global trace's own level is not
                // checked. The filter already applied is this trace's level.
                globalLog(pstrMessage);
                return ( write(DateTime.Now.ToString() + " : " + pstrMessage) ); 
            }
        }


        protected void globalLog(string pstrMessage)
        {
            ((Trace) Config.GLOBALTRACE).log(pstrMessage);            
        }        

        #region Surcharges 

        /// <summary>
        /// At debug level the full ToString(), stack trace included, is logged. Otherwise only
        /// Message is logged.
        /// </summary>
        protected bool log(int pnLevel, System.Exception pexMessage)
        {
            if (getLevel() == CSTDEBUGLEVEL) {
                return ( log(pnLevel, pexMessage.ToString()) );            
            } else {
                return ( log(pnLevel, pexMessage.Message) );   
            }
        }
        public bool log(int pnLevel, object objMessage)
        {
            // Strings, numbers and other IConvertible values are converted to text. Any other
            // type, or null, writes nothing and returns false.
            if (objMessage is System.IConvertible) {
                return ( log(pnLevel, System.Convert.ToString(objMessage)) );            
            } 
            else if (objMessage is System.Exception) {
                return ( log(pnLevel, (System.Exception)objMessage) );
            } 
            else if (objMessage is System.Text.StringBuilder) {
                return ( log(pnLevel, objMessage.ToString()) );
            }
            return false;
        }
        /// <summary>
        /// Log un message dans l'instance de log
        /// </summary>
        public bool log(int pnLevel, string pstrMessage)
        {       
            // A message below the current level is dropped but still reported as success (true).
            if (pnLevel >= getLevel()) {
                // Dividing by 10 picks the label: 0-9 DEBUG, 10-19 INFO, 20-29 WARN, 30-39 ERROR,
                // 40 and above FATAL. For example, 25 gives WARN.
                switch (pnLevel / 10) {
                    case 0:
                        return( log("DEBUG - " + pstrMessage) );
                    case 1:
                        return( log("INFO  - " + pstrMessage) );
                    case 2:
                        return( log("WARN  - " + pstrMessage) );
                    case 3:
                        return( log("ERROR - " + pstrMessage) );
                    default:
                        return( log("FATAL - " + pstrMessage) );
                }
            }
            return true;
        }
        #endregion

        /// <summary>
        /// Log un message de debug dans l'instance de log
        /// </summary>
        public bool debug(object pobjMessage)
        {
            return( log(CSTDEBUGLEVEL, pobjMessage) );
        }
        
        /// <summary>
        /// Log un message dans l'instance de log
        /// </summary>
        public bool info(object pobjMessage)
        {
            return( log(CSTINFOLEVEL, pobjMessage) );            
        }

        /// <summary>
        /// Log un message d'avertissement dans l'instance de log
        /// </summary>
        public bool warning(object pobjMessage)
        {
            return( log(CSTWARNLEVEL, pobjMessage) ); 
        }

        /// <summary>
        /// Log un message d'erreur dans l'instance de log
        /// </summary>
        public bool error(object pobjMessage)
        {
            return( log(CSTERRORLEVEL, pobjMessage) ); 
        }

        /// <summary>
        /// Log un message d'erreur fatale dans l'instance de log
        /// </summary>
        public bool fatal(object pobjMessage)
        {
            return( log(CSTFATALLEVEL, pobjMessage) ); 
        }

        #region ==================================================== | Virtual methods
        /// <summary>
        /// Retourne le type de la trace
        /// </summary>
        public abstract string getTraceType();

        #endregion
    }

}
