' Prepares a folder import on a Windows application server by generating scripts and helper files
' in a local Scripts directory, running some of them remotely and copying the rest over. The steps
' run in order: an optional database-user creation batch, a remote listing of the folder's .dat
' files, and a batch that gathers the matching .seq files into one list. Next comes a SQL script
' that resets each table's sequence, and last an APL.ini rewrite with new adxmother lines and
' emptied .users/.passwd files. Each step reports through AdxSadfsqCli, and the first failure's
' response code is returned.
#Region "Imports"
Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.diagnostics
Imports System.Resources
Imports System.Collections
Imports BeldeLix.Console.Comm.Client
Imports BeldeLix.Console.Resources
Imports BeldeLix.Console.Resources.Configuration
Imports BeldeLix.Console.Traces

#End Region

Partial Public Class ServeurAppli

#Region "GenScriptsImpFldNT - cliserv"

    ''' <summary>
    ''' Generation des scripts par dossiers importés
    ''' </summary>
    Private Function GenScriptsImpFldNT() As String

        ' Fic names the user/storage creation batch, FicImp appears only in a log message, and
        ' BatSeq is the base name of the generated sequence SQL script.
        Dim Fic As String, FicImp As String, BatSeq As String
        Dim ObjTexte As StreamWriter

        Dim FldScriptDir As String

        Dim sLstDat As String, sLstSeq As String
        Dim MyFic As StreamReader
        Dim MyLu As String
        Dim MyLu2 As String
        Dim PathFilTmp As String
        Dim sRes As String
        Dim s_OK As String
        Dim sLstSeqFile As String
        Dim IniData As String
        Dim SeqData As String
        Dim PathToIniFile As String
        Dim sysLine As String
        Dim errLine As String
        ' Filled with the existing adxmother lines of APL.ini while they are skipped, before new
        ' ones are written.
        Dim ToCopy As ArrayList
        ' Set to "YES" or "NO" in the SQL Server branch and passed as an argument to
        ' adcrapss7.bat.
        Dim ImportSizeIndex As String
        Dim allFileLine As String

        ' Local working directory, built with Config.PLATFORMSEP because it lives on the machine
        ' running this code, e.g. <temp>\Components\<server>_<name>_APPLICATION_<type>\Scripts;
        ' remote paths below use "\" because they target the Windows server.
        FldScriptDir = RessourceHelper.getTempDirectory(cfg) & Config.PLATFORMSEP & "Components" & Config.PLATFORMSEP & _FldServer & "_" & _FldName & "_APPLICATION_" _
            & _FldType & Config.PLATFORMSEP & "Scripts"

        ' With _FldImport = "ABC" these give _adxabcfil, _adxabcseq, _lstfilabc.txt,
        ' _lstfilseqabc.txt and _lstfilseqabc.bat; PathFilTmp and PathToIniFile are remote paths
        ' under _FldDir.
        FicImp = "_adx" + LCase(_FldImport) + "fil"
        BatSeq = "_adx" + LCase(_FldImport) + "seq"
        Fic = "_adxcreateuser"
        PathFilTmp = _FldDir & "\" & _FldImport & "\" & _FldImpData
        sLstDat = "_lstfil" + LCase(_FldImport) + ".txt"
        sLstSeq = "_lstfilseq" + LCase(_FldImport) + ".txt"
        sLstSeqFile = "_lstfilseq" + LCase(_FldImport) + ".bat"
        PathToIniFile = _FldDir & "\" & _FldImport

        ' Returned at the end; it keeps its "OK" value throughout, so the method returns "OK" only
        ' after every checked step succeeds.
        s_OK = "OK"
        Dim strtmp As String = _adxAdmSolution.AdxSadfsqCli.StrAdxDirTmp
        'Suppression du fichier log si celui-ci existe
        Dim strFileNameLog As String = PathFilTmp & "\" & _FldImport & ".log"
        ' Clears the previous import log in the remote data directory before any new work starts.
        _adxAdmSolution.AdxSadfsqCli.delFile(strFileNameLog)

        Tra.info("Starting creation of " & Fic & ".bat. (LibAdmLornetro.GenScriptsImpFldNT)")
        ' Overwrites (append = False) the local creation batch in ISO-8859-1; every early return
        ' in the Select below closes this writer first so the file is not left locked.
        ObjTexte = New StreamWriter(FldScriptDir & Config.PLATFORMSEP & Fic & ".bat", False, Codage_8859_1)
        ' Every generated batch first calls env.bat from the application directory to set up its
        ' environment.
        ObjTexte.WriteLine("Call ""{0}\bin\env.bat""", _AdxDir)
        ObjTexte.WriteLine(" ")
        ObjTexte.WriteLine("Rem *****************************************************")
        ObjTexte.WriteLine(" ")


        ' When _bUpdate is True nothing is added, so the batch holds only the env call and
        ' separator lines, and the database type is not checked either.
        If _bUpdate = False Then
            ' Only ORACLE and SQLSERVER are handled; any other type aborts with
            ' ERR_UNKNOWN_DATABASE_TYPE.
            Select Case UCase(_DbType)
                Case "ORACLE"
                    ' Verifier l'existence du tablespace liée au repertoire à importer
                    Dim typeCreation As String = RunVerifSchemaBase(_FldImport)
                    ' RunVerifSchemaBase answers "OK" when the folder's storage already exists,
                    ' "ERR_USER_CREATION" when it must be created, and any other value is returned
                    ' as the failure code.
                    If UCase(typeCreation) = "OK" Then
                        ' Test OK le tablespace existe... 
                        Tra.info("Tablespace for folder " & _FldImport & " exists. (LibAdmLornetro.GenerationScriptsAppliUnix)")
                    ElseIf (UCase(typeCreation) = "ERR_USER_CREATION") Then
                        Tra.info("Tablespace for folder " & _FldImport & " will be created. (LibAdmLornetro.GenerationScriptsAppliUnix)")

                        ' For application versions starting with V14 or 140 the short argument
                        ' list is written: data size, index size, folder twice, SID, then the tmp
                        ' directory.
                        If _adxSolution.ComponentApplication.Version.StartsWith("V14") OrElse _adxSolution.ComponentApplication.Version.StartsWith("140") Then
                            ObjTexte.WriteLine("Call ""{0}\ebin\adcrapora.bat"" {3} {4} {2} {2} {1} ""{0}\tmp""", _AdxDir, _OraSid, _FldImport, _ImpOraSizDat, _ImpOraSizIdx)
                        Else
                            ' When the imported folder is not _DosDOS, the fourth argument is
                            ' _DosDOS instead of the folder name repeated; %1 passes the generated
                            ' batch's first argument through to adcrapora.bat.
                            If Not _FldImport = _DosDOS Then
                                ObjTexte.WriteLine("Call ""{0}\ebin\adcrapora.bat"" {3} {4} {2} {7} %1 {2} {1} ""{0}\tmp""", _AdxDir, _OraSid, _FldImport, _ImpOraSizDat, _ImpOraSizIdx, _FldNameMain, AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")), _DosDOS)
                            Else
                                ObjTexte.WriteLine("Call ""{0}\ebin\adcrapora.bat"" {3} {4} {2} {2} %1 {2} {1} ""{0}\tmp""", _AdxDir, _OraSid, _FldImport, _ImpOraSizDat, _ImpOraSizIdx, _FldNameMain, AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlsystempwd")))
                            End If
                        End If

                        'Suppression des fichiers adxora et/ou adxodbc
                        'Suppression dans le repertoire import
                        sysLine = "rmdir /S /Q """ & PathToIniFile & "\FIL""" & vbCrLf
                        ' rmdir and mkdir are sent as one two-line command so FIL is recreated
                        ' empty in a single remote call.
                        sysLine = sysLine & "mkdir """ & PathToIniFile & "\FIL""" & vbCrLf ' creation d'un nouveau repertoire FIL car le precedent a ete supprimer par le .bat
                        ' A step counts as failed when runCmd answers anything but CST_RESPONSE_OK
                        ' or when anything is written to errLine, even if the command itself
                        ' returned OK.
                        sRes = _adxAdmSolution.AdxSadfsqCli.runCmd(sysLine, allFileLine, errLine)
                        ' si retour KO 
                        If sRes <> AdxServeur.CST_RESPONSE_OK OrElse errLine <> "" Then
                            Tra.error("Could not initialize directory """ & PathToIniFile & "\FIL"" : " & sRes & ". (LibAdmLornetro.GenerationScripsAppliNT)" & vbCrLf & errLine)
                            ObjTexte.Close()
                            Return sRes
                        End If
                        'Création OK "sadmin DOS" creation repertoire
                        Tra.info("Directory FIL initialized. (LibAdmLornetro.GenerationScripsAppliNT)")

                        ' Each file is deleted only if the server reports it exists, so a missing
                        ' adxodbc or adxora file is not an error.
                        If _adxAdmSolution.AdxSadfsqCli.isFileExist(_FldDir & "\" & _FldImport & "\adxodbc") = AdxServeur.CST_RESPONSE_OK Then
                            sysLine = "DEL /F /Q """ & _FldDir & "\" & _FldImport & "\adxodbc""" & vbCrLf
                            sRes = _adxAdmSolution.AdxSadfsqCli.runCmd(sysLine, allFileLine, errLine)
                            If sRes <> AdxServeur.CST_RESPONSE_OK OrElse errLine <> "" Then
                                Tra.error("Error while deleting existing files adxodbc et adxora. (LibAdmLornetro.RunBaseImpFldNT)" & vbCrLf & errLine)
                                ObjTexte.Close()
                                Return sRes
                            End If
                        End If

                        If _adxAdmSolution.AdxSadfsqCli.isFileExist(_FldDir & "\" & _FldImport & "\adxora") = AdxServeur.CST_RESPONSE_OK Then
                            sysLine = "DEL /F /Q """ & _FldDir & "\" & _FldImport & "\adxora""" & vbCrLf
                            sRes = _adxAdmSolution.AdxSadfsqCli.runCmd(sysLine, allFileLine, errLine)
                            If sRes <> AdxServeur.CST_RESPONSE_OK OrElse errLine <> "" Then
                                Tra.error("Error while deleting existing files adxodbc et adxora. (LibAdmLornetro.RunBaseImpFldNT)" & vbCrLf & errLine)
                                ObjTexte.Close()
                                Return sRes
                            End If
                        End If
                    Else
                        Tra.error("Error while detecting tablespace existence for folder " & _FldImport & " : " & typeCreation & ". (LibAdmLornetro.GenerationScriptsAppliUnix)")
                        ObjTexte.Close()
                        Return typeCreation
                    End If
                Case "SQLSERVER"
                    ' Only the value "2" selects "YES"; empty or any other value gives "NO".
                    If _SqlOtherFileGroup = "2" Then
                        ImportSizeIndex = "YES"
                    Else
                        ImportSizeIndex = "NO"
                    End If
                    Dim typeCreation As String = RunVerifSchemaBase(_FldImport)
                    If UCase(typeCreation) = "OK" Then
                        Tra.info("storage for folder " & _FldImport & " exists. (LibAdmLornetro.GenScriptsImpFldNT)")
                    ElseIf (UCase(typeCreation) = "ERR_USER_CREATION") Then
                        Tra.info("Tablespace for folder " & _FldImport & " will be created. (LibAdmLornetro.GenScriptsImpFldNT)")
                        ' Same version split as for Oracle: V14/140 passes the folder, base, tmp
                        ' directory, ImportSizeIndex and both sizes; later versions insert the
                        ' mother folder argument and "%1" before them.
                        If _adxSolution.ComponentApplication.Version.StartsWith("V14") OrElse _adxSolution.ComponentApplication.Version.StartsWith("140") Then
                            ObjTexte.WriteLine("Call ""{0}\ebin\adcrapss7.bat"" {2} {1} ""{0}\tmp"" {3} {4} {5}", _AdxDir, _SqlBase, _FldImport, ImportSizeIndex, _ImpOraSizDat, _ImpOraSizIdx)
                        Else
                            If Not _FldImport = _DosDOS Then
                                ObjTexte.WriteLine("Call ""{0}\ebin\adcrapss7.bat"" {2} {1} ""{0}\tmp"" {6} ""%1"" {3} {7} {8}", _AdxDir, _SqlBase, _FldImport, ImportSizeIndex, AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlinternalpwd")), _MainFldName, _DosDOS, _ImpOraSizDat, _ImpOraSizIdx)
                            Else
                                ObjTexte.WriteLine("Call ""{0}\ebin\adcrapss7.bat"" {2} {1} ""{0}\tmp"" {2} ""%1"" {3} {6} {7}", _AdxDir, _SqlBase, _FldImport, ImportSizeIndex, AdxServeur.decryptPasswd(_adxSolution.ComponentDatabase.dictionnaryGet("database.software.sqlinternalpwd")), _MainFldName, _ImpOraSizDat, _ImpOraSizIdx)
                            End If
                        End If

                        'Suppression des fichiers adxora et/ou adxodbc
                        'Suppression dans le repertoire import
                        sysLine = "rmdir /S /Q """ & PathToIniFile & "\FIL""" & vbCrLf
                        sysLine = sysLine & "mkdir """ & PathToIniFile & "\FIL""" & vbCrLf ' creation d'un nouveau repertoire FIL car le precedent a ete supprimer par le .bat
                        sRes = _adxAdmSolution.AdxSadfsqCli.runCmd(sysLine, allFileLine, errLine)
                        ' si retour KO 
                        If sRes <> AdxServeur.CST_RESPONSE_OK OrElse errLine <> "" Then
                            Tra.error("Could not initialize directory """ & PathToIniFile & "\FIL"" : " & sRes & ". (LibAdmLornetro.GenerationScripsAppliNT)" & vbCrLf & errLine)
                            ObjTexte.Close()
                            Return sRes
                        End If
                        'Création OK "sadmin DOS" creation repertoire
                        Tra.info("Directory FIL initialized. (LibAdmLornetro.GenerationScripsAppliNT)")

                        If _adxAdmSolution.AdxSadfsqCli.isFileExist(_FldDir & "\" & _FldImport & "\adxodbc") = AdxServeur.CST_RESPONSE_OK Then
                            sysLine = "DEL /F /Q """ & _FldDir & "\" & _FldImport & "\adxodbc""" & vbCrLf
                            sRes = _adxAdmSolution.AdxSadfsqCli.runCmd(sysLine, allFileLine, errLine)
                            If sRes <> AdxServeur.CST_RESPONSE_OK OrElse errLine <> "" Then
                                Tra.error("Error while deleting existing files adxodbc et adxora. (LibAdmLornetro.RunBaseImpFldNT)" & vbCrLf & errLine)
                                ObjTexte.Close()
                                Return sRes
                            End If
                        End If

                        If _adxAdmSolution.AdxSadfsqCli.isFileExist(_FldDir & "\" & _FldImport & "\adxora") = AdxServeur.CST_RESPONSE_OK Then
                            sysLine = "DEL /F /Q """ & _FldDir & "\" & _FldImport & "\adxora""" & vbCrLf
                            sRes = _adxAdmSolution.AdxSadfsqCli.runCmd(sysLine, allFileLine, errLine)
                            If sRes <> AdxServeur.CST_RESPONSE_OK OrElse errLine <> "" Then
                                Tra.error("Error while deleting existing files adxodbc et adxora. (LibAdmLornetro.RunBaseImpFldNT)" & vbCrLf & errLine)
                                ObjTexte.Close()
                                Return sRes
                            End If
                        End If
                    Else
                        Tra.error("Error while detecting storage existence for folder " & _FldImport & " : " & typeCreation & ". (LibAdmLornetro.GenScriptsImpFldNT)")
                        ObjTexte.Close()
                        Return typeCreation
                    End If

                Case Else
                    ' Reached only when _bUpdate is False; the partly written batch is closed and
                    ' left on disk.
                    Tra.error("Unknown database type : " & _DbType & ". ( LibAdmLornetro.GenScriptsImpFldNT)")
                    ObjTexte.Close()
                    Return "ERR_UNKNOWN_DATABASE_TYPE"
            End Select
        End If

        ' fin du script de creation des tables import.
        ObjTexte.WriteLine(" ")
        ObjTexte.WriteLine("Rem *****************************************************")
        ObjTexte.WriteLine(" ")
        ' The creation batch is finished here but stays local until it is copied to the server
        ' after the SQL script is built.
        ObjTexte.Close()
        Tra.info("Creation of " & Fic & ".bat done. (LibAdmLornetro.GenScriptsImpFldNT)")

        ' Générer le fichier contenant la liste des fichiers .DAT
        sysLine = "dir """ & PathFilTmp & "\*.dat"" /b > """ & PathFilTmp & "\" & sLstDat & """"
        ' dir /b writes bare file names, one per line, e.g. "abc.dat", into sLstDat inside the
        ' remote data directory.
        sRes = _adxAdmSolution.AdxSadfsqCli.runCmd(sysLine, allFileLine, errLine)
        If sRes <> AdxServeur.CST_RESPONSE_OK OrElse errLine <> "" Then
            Tra.error("Error while creating tables list for folder to import : " & sRes & ". (LibAdmLornetro.GenScriptsImpFldNT)" & vbCrLf & errLine)
            Return sRes
        End If
        Tra.info("Tables list for folder to import created. (LibAdmLornetro.GenScriptsImpFldNT)")
        'recuperer le fichier contenant la liste des fichiers .DAT pour la base import
        sRes = _adxAdmSolution.AdxSadfsqCli.getFile(PathFilTmp & "\" & sLstDat,
                                                    FldScriptDir & Config.PLATFORMSEP & sLstDat)
        ' The list is brought back to the local Scripts directory because it is read twice below,
        ' once to build the .seq batch and once to build the SQL script.
        If UCase(sRes) <> "OK" Then
            Tra.error("Error while retrieving tables list for folder to import : " & sRes & ". (LibAdmLornetro.GenScriptsImpFldNT)")
            Return sRes
        End If

        Tra.info("Starting creation of " & sLstSeqFile & ". (LibAdmLornetro.GenScriptsImpFldNT)")
        ' On a le fichier contenant la liste des fichiers .dat
        ' Generer le fichier contenant la liste des fichiers .seq (.txt car on dois  ajouter ensuite les valeurs des sequences )
        ObjTexte = New StreamWriter(FldScriptDir & Config.PLATFORMSEP & sLstSeqFile, False, Codage_8859_1)
        ' The generated batch concatenates, for every .dat table, its .seq file into sLstSeq on
        ' the server.
        ObjTexte.WriteLine("@Echo off")
        ObjTexte.WriteLine("Call ""{0}\bin\env.bat""", _AdxDir)
        ObjTexte.WriteLine("Cd ""{0}\FIL""", PathToIniFile)
        ObjTexte.WriteLine(" ")
        ObjTexte.WriteLine("Rem *****************************************************")
        ObjTexte.WriteLine(" ")
        ' The single > recreates sLstSeq, so a rerun starts from a fresh list; the loop lines
        ' below only append with >>.
        ObjTexte.WriteLine("echo List of seq files with sequence number > ""{0}\{1}""", PathFilTmp, sLstSeq)
        MyFic = New StreamReader(FldScriptDir & Config.PLATFORMSEP & sLstDat, Codage_8859_1)
        MyLu = MyFic.ReadLine()
        While Not MyLu Is Nothing
            ' "abc.dat" becomes "ABC.seq"; the upper-cased base name is the key that RecupSeqVal
            ' later looks up.
            MyLu = System.IO.Path.GetFileNameWithoutExtension(MyLu).ToUpper
            MyLu = MyLu & ".seq"
            ' Each table contributes three parts to the list: the .seq file name, the file's
            ' contents via type, and an empty line from echo.
            ObjTexte.WriteLine("echo {0} >> ""{2}\{1}""", MyLu, sLstSeq, PathFilTmp)
            ObjTexte.WriteLine("type ""{2}\{0}"" >> ""{2}\{1}""", MyLu, sLstSeq, PathFilTmp)
            ObjTexte.WriteLine("echo.>> ""{2}\{1}""", MyLu, sLstSeq, PathFilTmp)

            MyLu = MyFic.ReadLine()
        End While
        ObjTexte.Close()
        Tra.info("Creation of " & sLstSeqFile & " done. (LibAdmLornetro.GenScriptsImpFldNT)")
        ' The writer is closed before the copy so the batch is complete on disk when it is sent.
        MyFic.Close()
        ' importer sur le serveur d'appli, le fichier .bat 
        sRes = _adxAdmSolution.AdxSadfsqCli.copyFile(FldScriptDir & Config.PLATFORMSEP & sLstSeqFile,
                                                    PathFilTmp & "\" & sLstSeqFile)
        ' The batch must sit in the remote data directory because it is run there by its full path
        ' just below.
        If (sRes = AdxServeur.CST_RESPONSE_OK) Then
            Tra.info("File " & sLstSeqFile & " sent on application server with success. (LibAdmLornetro.GenScriptsImpFldNT)")
        Else
            Tra.error("Error when sending file " & sLstSeqFile & " on application server : " & sRes & ". (LibAdmLornetro.GenScriptsImpFldNT)")
            Return sRes
        End If
        ' The batch may run long on large folders, so the long timeout is set and restored to
        ' default on both the failure and success paths.
        _adxAdmSolution.AdxSadfsqCli.setLongTimeout()

        Tra.info("Starting running " & sLstSeqFile & "... (LibAdmLornetro.GenerationScripsAppliNT)")
        sysLine = PathFilTmp & "\" & sLstSeqFile
        sRes = _adxAdmSolution.AdxSadfsqCli.runCmd(sysLine, allFileLine, errLine)
        ' Any stderr output, such as from type on a missing .seq file, fails this step as well.
        If sRes <> AdxServeur.CST_RESPONSE_OK OrElse errLine <> "" Then
            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
            Tra.error("Error while running " & sLstSeqFile & " in folder to import : " & sRes & ". (LibAdmLornetro.GenScriptsImpFldNT)" & vbCrLf & errLine)
            Return sRes
        End If
        Tra.info(sLstSeqFile & " running done (LibAdmLornetro.GenScriptsImpFldNT)")
        _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()

        ' recuperer le fichier contenant la liste des fichiers .SEQ
        _adxAdmSolution.AdxSadfsqCli.setLongTimeout()
        ' sLstSeq is fetched locally so RecupSeqVal can read sequence values without further
        ' remote calls.
        sRes = _adxAdmSolution.AdxSadfsqCli.getFile(PathFilTmp & "\" & sLstSeq,
                                                    FldScriptDir & Config.PLATFORMSEP & sLstSeq)
        If sRes <> AdxServeur.CST_RESPONSE_OK Then
            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
            Tra.error("Error while retrieving tables list for folder to import : " & sRes & ". (LibAdmLornetro.GenScriptsImpFldNT)")
            Return sRes
        End If
        Tra.info("File " & sLstSeq & " retrieve from application server with success. (LibAdmLornetro.GenScriptsImpFldNT)")
        _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()

        '-> entrer leur valeur dans les fichier *.seq concerné 
        ' verifier que s_OK = "OK"
        If s_OK <> "OK" Then
            Return s_OK
        End If

        ' activité OK 

        Tra.info("Creation of " & FicImp & ".bat done. (LibAdmLornetro.GenerationScripsAppliNT)")

        ' maintenant que l'on a le fichier des fichiers .seq et leur valeur de sequence , on peut creer le fichier qui va les uploader

        ' Generer le fichier de création des séquences dans la base IMPORT
        Tra.info("Starting creation of " & BatSeq & ".sql. (LibAdmLornetro.GenScriptsImpFldNT)")
        ' Builds one SQL script that recreates or resets a sequence per .dat table, in the order
        ' of the dir listing.
        ObjTexte = New StreamWriter(FldScriptDir & Config.PLATFORMSEP & BatSeq & ".sql", False, Codage_8859_1)
        MyFic = New StreamReader(FldScriptDir & Config.PLATFORMSEP & sLstDat, Codage_8859_1)
        MyLu = MyFic.ReadLine()
        MyLu2 = ""
        While Not MyLu Is Nothing
            ' The key matches the name echoed into sLstSeq, e.g. "abc.dat" gives "ABC".
            MyLu = UCase(System.IO.Path.GetFileNameWithoutExtension(MyLu))

            ' On recupere la valeur courant de la sequence ( une valeur vide tester)
            MyLu2 = RecupSeqVal(FldScriptDir & Config.PLATFORMSEP & sLstSeq, MyLu)
            ' On the sentinel value the loop stops, both files are closed and
            ' ERR_SEQNUMBER_NOT_FOUND is returned, leaving a partial SQL script; the next line is
            ' read only on success.
            If MyLu2 <> "WNG_SEQNUMBER_NOT_FOUND" Then
                ' With _NoSVGData set and _UseDBImp off, every sequence restarts at 1 instead of
                ' the value read from the .seq file.
                If _NoSVGData AndAlso Not _UseDBImp Then
                    MyLu2 = "1"
                End If
                ObjTexte.WriteLine("/* Update sequence table for {0} */", MyLu)
                If UCase(_DbType) = "SQLSERVER" Then
                    ' SQL Server 2000, 8 and 9 keep sequences in the SS_SEQUENCE table, 10 uses
                    ' the drop/create procedures and 11 uses native sequences; any other version
                    ' writes only the comment line for the table.
                    If _DbVer = "2000" OrElse _DbVer = "8" OrElse _DbVer = "9" Then
                        ObjTexte.WriteLine("update dbo.SS_SEQUENCE set value = {0} Where name ='{1}' and usr = '{2}'", MyLu2, MyLu, _FldImport)
                        ObjTexte.WriteLine("go")
                    ElseIf _DbVer = "10" Then
                        ObjTexte.WriteLine("execute dbo.adx_drop_sequence '{2}','{1}'", MyLu2, MyLu, _FldImport)
                        ' Arguments here are folder, table, main folder, then the value; e.g. ABC
                        ' with value 42 gives "execute dbo.adx_create_sequence
                        ' 'MAIN','ABC','ABC',42" when main is MAIN.
                        ObjTexte.WriteLine("execute dbo.adx_create_sequence '{3}','{2}','{1}',{0}", MyLu2, MyLu, _FldImport, _FldNameMain)
                        ObjTexte.WriteLine("go")
                    ElseIf _DbVer = "11" Then
                        ObjTexte.WriteLine("alter sequence {2}.SEQ_{1} restart with {0}", MyLu2, MyLu, _FldImport)
                        ObjTexte.WriteLine("go")
                    End If
                Else
                    ' The Oracle sequence is dropped and recreated rather than altered; e.g. table
                    ' ABC in folder FLD with value 42 gives "create sequence FLD.SEQ_ABC INCREMENT
                    ' BY 1 START WITH 42;".
                    ObjTexte.WriteLine("drop sequence {0}.SEQ_{1};", _FldImport, MyLu)
                    ObjTexte.WriteLine("commit;")
                    ObjTexte.WriteLine("create sequence {0}.SEQ_{1} INCREMENT BY 1 START WITH {2};", _FldImport, MyLu, MyLu2)
                    ObjTexte.WriteLine("commit;")
                    ' Runtime versions starting with V140 or 140 grant read access to two fixed
                    ' roles; others grant it to the <main folder>_ADX_SYS role.
                    If _adxSolution.ComponentRuntimeMain.Version.StartsWith("V140") OrElse _adxSolution.ComponentRuntimeMain.Version.StartsWith("140") Then
                        ObjTexte.WriteLine("grant select on {0}.SEQ_{1} to USER_LORNETRO;", _FldImport, MyLu)
                        ObjTexte.WriteLine("commit;")
                        ObjTexte.WriteLine("grant select on {0}.SEQ_{1} to ADMIN_LORNETRO;", _FldImport, MyLu)
                        ObjTexte.WriteLine("commit;")
                    Else
                        ObjTexte.WriteLine("grant select on {0}.SEQ_{1} to {2}_ADX_SYS;", _FldImport, MyLu, _FldNameMain)
                        ObjTexte.WriteLine("commit;")
                    End If
                End If

                ObjTexte.WriteLine(" ")

                MyLu = MyFic.ReadLine()
            Else
                Tra.error("Error while retrieving tables sequence number in " & sLstSeq & " for table : " & MyLu & ". (LibAdmLornetro.GenScriptsImpFldNT)")
                ObjTexte.Close()
                MyFic.Close()
                Return "ERR_SEQNUMBER_NOT_FOUND"
            End If
        End While
        MyFic.Close()

        ' Runtime versions starting with V14, 14, V15, 15 or V5 also get the ADOVAL parameter
        ' updates; only Oracle scripts end with commit and exit.
        If _adxSolution.ComponentRuntimeMain.Version.StartsWith("V14") OrElse _adxSolution.ComponentRuntimeMain.Version.StartsWith("14") OrElse _adxSolution.ComponentRuntimeMain.Version.StartsWith("V15") OrElse _adxSolution.ComponentRuntimeMain.Version.StartsWith("15") OrElse _adxSolution.ComponentRuntimeMain.Version.StartsWith("V5") Then
            ' An empty or missing history folder is stored as a single space rather than an empty
            ' string.
            If Not _DosHis Is Nothing AndAlso Not _DosHis = "" Then
                ObjTexte.WriteLine("update " & _FldImport & ".ADOVAL set VALEUR_0 = '" & _DosHis & "' Where PARAM_0 ='HISDOS';")
            Else
                ObjTexte.WriteLine("update " & _FldImport & ".ADOVAL set VALEUR_0 = ' ' Where PARAM_0 ='HISDOS';")
            End If

            If UCase(_DbType) = "SQLSERVER" Then
                ' TYPDBA is set to 2 for SQL Server and 1 for Oracle.
                ObjTexte.WriteLine("update " & _FldImport & ".ADOVAL set VALEUR_0 = 2 Where PARAM_0 ='TYPDBA';")
            Else
                ObjTexte.WriteLine("update " & _FldImport & ".ADOVAL set VALEUR_0 = 1 Where PARAM_0 ='TYPDBA';")
                ObjTexte.WriteLine("commit;")
                ObjTexte.WriteLine("exit")
            End If
        Else ' avant la version 14
            If UCase(_DbType) = "ORACLE" Then
                ObjTexte.WriteLine("commit;")
                ObjTexte.WriteLine("exit")
            End If
        End If

        ObjTexte.Close()
        Tra.info("Creation of " & BatSeq & ".sql done. (LibAdmLornetro.GenerationScripsAppliNT)")
        ' The long timeout covers both copies; each failure path restores the default before
        ' returning.
        _adxAdmSolution.AdxSadfsqCli.setLongTimeout()
        ' importer sur le serveur d'appli, le fichier .bat 
        sRes = _adxAdmSolution.AdxSadfsqCli.copyFile(FldScriptDir & Config.PLATFORMSEP & Fic & ".bat",
                                                    PathFilTmp & "\" & Fic & ".bat")
        If (sRes = AdxServeur.CST_RESPONSE_OK) Then
            Tra.info("File " & Fic & ".bat sent on application server with success. (LibAdmLornetro.GenerationScripsAppliNT)")
        Else
            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
            Tra.error("Error when sending file " & Fic & ".bat on application server : " & sRes & ". (LibAdmLornetro.GenScriptsImpFldNT)")
            Return sRes
        End If

        ' importer sur le serveur d'appli, le fichier .sql 
        sRes = _adxAdmSolution.AdxSadfsqCli.copyFile(FldScriptDir & Config.PLATFORMSEP & BatSeq & ".sql",
                                                    PathFilTmp & "\" & BatSeq & ".sql")
        If (sRes = AdxServeur.CST_RESPONSE_OK) Then
            Tra.info("File " & BatSeq & ".sql sent on application server with success. (LibAdmLornetro.GenScriptsImpFldNT)")
        Else
            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
            Tra.error("Error when sending file " & BatSeq & ".sql on application server : " & sRes & ". (LibAdmLornetro.GenScriptsImpFldNT)")
            Return sRes
        End If

        _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
        ' Modifie les lignes adxmother dans le fichier APL.ini
        IniData = ""
        SeqData = ""
        Tra.info("Reading file APL.ini. (LibAdmLornetro.GenScriptsImpFldNT)")
        ' APL.ini is read whole from the import folder's root, not from the data directory.
        sRes = _adxAdmSolution.AdxSadfsqCli.readFile(PathToIniFile & "\APL.ini", IniData)
        If sRes = AdxServeur.CST_RESPONSE_OK Then
            Tra.info("File APL.ini read from server with success. (LibAdmLornetro.GenScriptsImpFldNT)")
        Else
            _adxAdmSolution.AdxSadfsqCli.setDefaultTimeout()
            Tra.error("Error when reading file " & PathToIniFile & "\APL.ini on application server : " & sRes & ". (LibAdmLornetro.GenScriptsImpFldNT)")
            Return sRes
        End If

        Tra.info("Processing file APL.ini. (LibAdmLornetro.GenScriptsImpFldNT)")
        Dim objreader As New StringReader(IniData)
        Dim TmpStrMother As String
        ToCopy = New ArrayList()
        ' Expects the first line, then the block of adxmother lines, then at least one further
        ' line; the first line is kept unchanged.
        SeqData = objreader.ReadLine() & vbLf 'Lecture de la ligne seq (1)
        TmpStrMother = objreader.ReadLine() 'Lecture de la ligne adxmother
        ' Existing adxmother lines are skipped so they are replaced, not duplicated, by the lines
        ' written below.
        While (TmpStrMother.StartsWith("adxmother") = True)
            ToCopy.Add(TmpStrMother)
            TmpStrMother = objreader.ReadLine() 'Passe à la ligne suivante
        End While
        ' Importing into a folder other than _DosDOS gives three mothers (_DosDOS, _DosRef,
        ' _MainFldName); importing _DosDOS itself gives two (_DosRef, _MainFldName).
        If _FldImport <> _DosDOS Then
            SeqData &= "adxmother(0) = """ & _DosDOS & """" & vbLf 'Ajout des lignes Mother
            SeqData &= "adxmother(1) = """ & _DosRef & """" & vbLf 'suivant le besoin
            SeqData &= "adxmother(2) = """ & _MainFldName & """" & vbLf
        Else
            SeqData &= "adxmother(0) = """ & _DosRef & """" & vbLf
            SeqData &= "adxmother(1) = """ & _MainFldName & """" & vbLf
        End If
        ' The first non-adxmother line ends the skip loop, so it must be written back before the
        ' rest is copied.
        SeqData &= TmpStrMother & vbLf  'ajoute la première ligne qui n'est pas une ligne adxmother
        While objreader.Peek() > -1 'Ajoute toutes les autres lignes
            SeqData &= objreader.ReadLine() & vbLf
        End While
        ' The rebuilt file is written back in ISO-8859-1 with every line ended by LF only.
        sRes = _adxAdmSolution.AdxSadfsqCli.putFile(PathToIniFile & "\APL.ini", SeqData, AdxServeur.ENCODING_ISO_8859_1)

        If sRes <> AdxServeur.CST_RESPONSE_OK Then
            Tra.error("Error when sending file " & _FldImport & "\APL.ini on application server : " & sRes & ". (LibAdmLornetro.GenScriptsImpFldNT)")
            Return sRes
        End If

        ' vider les fichiers .users et .passwd du dossier
        sysLine = "type NUL > """ & PathToIniFile & "\.users""" & vbCrLf
        sysLine = sysLine & "type NUL > """ & PathToIniFile & "\.passwd""" & vbCrLf
        sRes = _adxAdmSolution.AdxSadfsqCli.runCmd(sysLine, allFileLine, errLine)
        ' The result of the truncation command is not checked; the method returns "OK" once
        ' APL.ini has been written.
        Return s_OK
    End Function

#End Region

End Class
