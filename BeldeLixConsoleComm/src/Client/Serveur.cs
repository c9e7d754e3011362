namespace BeldeLix.Console.Comm.Client
{
	using System;
	using System.Collections;
	using System.Net;
	using BeldeLix.Console.Resources.Configuration;


    public class Serveur
    {
        /// <summary>
        /// Shared by every instance and keyed by the trimmed, lower-cased host name; values are the
        /// resolved names. Hashtable allows many readers but only one writer at a time.
        /// </summary>
        private static Hashtable _tblServeurName;
        /// <summary>
        /// _strHostname contient le nom de machine sous sa forme qualifiée FQDN.
        /// </summary>
        private String _strHostname;
        private String _strPort;
        private String _strUser;
        private String _strPwd;
        private String _strPlatForm;

        protected Config _cfgContext;


        static Serveur()
        {
            // The table must exist before resetCache fills it with the loopback entries.
            _tblServeurName = new Hashtable();
            //--
            resetCache();
        }


        /// <summary>
        /// Constructeur
        /// </summary>
        /// <param name="pstrHostName">Nom du serveur ( de la machine ) d'exécution du poste serveur.</param>
        /// <param name="pstrPort">Port sur lequel le server écoute.</param>
        /// <param name="pConfig">Contexte d'exécution</param>
        public Serveur( String pstrHostName, String pstrPort, Config pConfig )
        {
            // Empty names are rejected as well as null, matching setHostName, which would throw
            // anyway.
            if ( pstrHostName == null || pstrHostName == "" )
            {
                // The reported parameter name differs from the argument's real name.
                throw new ArgumentNullException( "name");
            }
            if ( pstrPort == null || pstrPort == "")
            {
                throw new ArgumentNullException( "port" );
            }
            if ( pConfig == null )
            {
                throw new ArgumentNullException( "pConfig" );
            }
            //--
            _cfgContext = pConfig;
            //--
            setHostName( pstrHostName );
            // Setting the host name first means the port's debug trace already shows the resolved
            // host.
            setPort( pstrPort );
            //--
            if ( Config.GDEBUG )
            {
                // The context is assigned before any setter runs because toString reads
                // _cfgContext.CONFIGNAME.
                pConfig.MODULETRACE.debug( String.Format( "Created {0}" , toString() ) );
            }
        }




        /// <summary>
        /// Constructeur
        /// </summary>
        /// <param name="pstrHostName">Nom du serveur ( de la machine ) d'exécution du poste serveur.</param>
        /// <param name="pstrPort">Port sur lequel le server écoute.</param>
        /// <param name="pstrUser">Nom d'utilisateur pour une connexion à base de login / mot de passe.</param>
        /// <param name="pConfig">Contexte d'exécution</param>
        public Serveur( String pstrHostName, String pstrPort, String pstrUser, Config pConfig ) : this( pstrHostName, pstrPort, pConfig )
        {
            // No check is made here, so a null user is accepted.
            setUser( pstrUser );
        }



        /// <summary>
        /// Constructeur
        /// </summary>

        public Serveur( String pstrHostName, String pstrPort, String pstrUser, String pstrPwd, Config pConfig ) : this( pstrHostName, pstrPort, pstrUser,  pConfig )
        {
            // A null password is accepted; toString then shows an empty password field.
            setPwd( pstrPwd );
        }

        /// <summary>
        /// Modifie le nom d'hôte du serveur. Le nom fourni est résolu en nom qualifié.
        /// </summary>
        public virtual void setHostName( String pstrHostName )
        {
            if ( pstrHostName == null || pstrHostName == "" )
            {
                throw new ArgumentNullException( "hostname" );
            }
            //--
            if ( Config.GDEBUG )
            {
                _cfgContext.MODULETRACE.debug( String.Format( "{0} : Settings new Hostname {1}" , toString() , pstrHostName ) );
            }
            // Resolution may block on DNS the first time a name is seen.
            _strHostname = Serveur.getFullHostName( pstrHostName, _cfgContext );
        }


        public virtual String getHostName()
        {
            return _strHostname;
        }



        /// <summary>
        /// No validation is applied; null is allowed.
        /// </summary>
        public virtual String PlateForm
        {
            get
            {
                return _strPlatForm;
            }
            set
            {
                _strPlatForm = value;
            }
        }



        public virtual void setPort( String pstrPort )
        {
            if ( pstrPort == null || pstrPort == "" )
            {
                throw new ArgumentNullException( "port" );
            }
            //--
            if ( Config.GDEBUG )
            {
                _cfgContext.MODULETRACE.debug( String.Format( "{0} : Settings new Port {1}" , toString() , pstrPort ) );
            }
            // The port is kept as text; it is not checked to be numeric or in range.
            _strPort = pstrPort;
        }



        public virtual String getPort()
        {
            return _strPort;
        }



        public virtual void setUser( String pstrUser )
        {
            if ( Config.GDEBUG )
            {
                _cfgContext.MODULETRACE.debug( String.Format( "{0} : Settings new User {1}" , toString() , pstrUser ) );
            }
            _strUser = pstrUser;
        }

        public virtual String getUser()
        {
            return _strUser;
        }



        public virtual void setPwd( String pstrPwd )
        {
            if ( Config.GDEBUG )
            {
                // Only the presence of a password is traced, never its value.
                _cfgContext.MODULETRACE.debug( String.Format( "{0} : Settings new Password {1}", toString(), pstrPwd == null ? null : "****" ) );
            }
            _strPwd = pstrPwd;
        }



        public virtual String getPwd()
        {
            return _strPwd;
        }



        public virtual String toString()
        {
            // The password is shown only as "****" or empty so it never reaches the trace.
            return String.Format( "Serveur[@hostname='{0}'][@port='{1}'][@user='{2}'][@pwd='{3}'][@ctx='{4}'] - {5}" , _strHostname, _strPort, _strUser, _strPwd == null ? null : "****", _cfgContext.CONFIGNAME, GetHashCode() );
        }






        /// <summary>
        /// Effectue la résolution du nom d'hôte.
        /// </summary>
        /// <param name="pstrHostname">Nom d'hôte éventuellement non qualifié.</param>
        public static String getFullHostName( String pstrHostname, Config pConfig )
        {
            if ( pstrHostname == null || pstrHostname == "" )
            {
                throw new ArgumentNullException( "hostname" );
            }
            if ( pConfig == null )
            {
                throw new ArgumentNullException( "pConfig" );
            }
            //--
            String strHost = pstrHostname.Trim().ToLower();
            //--
            if ( _tblServeurName.ContainsKey( strHost ) )
            {
                // Cached names, including the loopback entries from resetCache, skip both the IP
                // check and DNS.
                return ( String ) _tblServeurName[ strHost ];
            }
            //--
            //-
            //L'hôte a-t-il été déclaré au lieu d'un FQDN.
            try
            {
                //--
                //IPAddress.Parse throw une exception si l'adresse n'est pas validée.
                IPAddress.Parse( strHost );
                //--
                //Aucune exception n'a été levée, l'adresse est correctement formatée.
                lock ( _tblServeurName.SyncRoot )
                {
                    _tblServeurName[ strHost ] = strHost;
                }
                // A literal IP address is cached as itself and never sent to DNS.
                return strHost;
            }
            catch
            {
            }
            //-
            //DateTime début de résolution du nom hôte.
            DateTime dtmDemarrage = DateTime.Now;
            DateTime dtmArret;
            TimeSpan tsEcart;
            //--
            string strResolved = strHost;
            // On lookup failure the trimmed, lower-cased input is kept as the result and still
            // cached below, so an unresolvable name is never looked up again until resetCache
            // runs.
            try
            {
                //--
                strResolved = Dns.GetHostByName( strHost ).HostName.ToLower();
                //--
                //DateTime de position de la résolution de nom hôte.
                dtmArret = DateTime.Now;
                tsEcart = dtmArret.Subtract( dtmDemarrage );
                // Logged whether or not Config.GDEBUG is set, unlike the instance setters.
                pConfig.MODULETRACE.debug( String.Format( "Hostname {0} parsed to {1} in {2}" , pstrHostname , strResolved , tsEcart.ToString() ) );
                //--
            }
            catch
            {
                //--
                //DateTime de position de la résolution de nom hôte.
                dtmArret = DateTime.Now;
                tsEcart = dtmArret.Subtract( dtmDemarrage );
                pConfig.MODULETRACE.debug( String.Format( "Could not parse Hostname {0}, time elapsed {1}" , pstrHostname , tsEcart.ToString() ) );
            }
            //--
            lock ( _tblServeurName.SyncRoot )
            {
                _tblServeurName[ strHost ] = strResolved;
                // The resolved name is also cached as its own key so a later call with the FQDN
                // returns without a DNS lookup. Example: "srv01" resolving to "srv01.corp.local"
                // leaves two entries, both mapping to "srv01.corp.local".
                if ( !_tblServeurName.ContainsKey( strResolved ) )
                {
                    //--
                    //Potentiellement ambigü si le nom par lequer on a résolu le nom d'hôte avait identique à une réalité.
                    _tblServeurName.Add( strResolved, strResolved );
                }
            }
            //--
            return strResolved;
        }



        /// <summary>
        /// Clears every resolved name, then puts back the loopback names so they never reach DNS.
        /// </summary>
        public static void resetCache()
        {
            lock ( _tblServeurName.SyncRoot )
            {
                _tblServeurName.Clear();
                _tblServeurName.Add( "localhost" , "localhost" );
                _tblServeurName.Add("localhost.localdomain", "localhost.localdomain");
                _tblServeurName.Add( "127.0.0.1" , "127.0.0.1" );
            }
        }



        public static String getShortHostName( String pstrHostname, Config pConfig )
        {
            if ( pstrHostname == null || pstrHostname == "" )
            {
                throw new ArgumentNullException( "hostname" );
            }
            if ( pConfig == null )
            {
                throw new ArgumentNullException( "pConfig" );
            }
            //--
            if ( String.Compare( pstrHostname, "localhost", true ) == 0 || String.Compare( pstrHostname, "localhost.localdomain", true ) == 0 )
            {
                return "localhost";
            }
            //--
            //L'hôte a-t-il été déclaré au lieu d'un FQDN.
            try
            {
                //--
                //IPAddress.Parse throw une exception si l'adresse n'est pas validée.
                IPAddress.Parse( pstrHostname );
                //--
                //Aucune exception n'a été levée, l'adresse est correctement formatée.
                return pstrHostname;
            }
            catch
            {
            }
            // Example: "Srv01.Corp.Local" gives "srv01". A name starting with "." yields an empty
            // string.
            if ( pstrHostname.IndexOf( "." ) > -1 )
            {
                return pstrHostname.Substring( 0, pstrHostname.IndexOf( "." ) ).ToLower();
            }
            // A name without a dot is returned lower-cased but not trimmed.
            return pstrHostname.ToLower();
        }
    }
}
