Imports System.IO
Imports System.Text

Partial Public Class ServeurAppli

#Region "Chargement de la liste des fichiers de séquence"

    ''' <summary>Recupere dans 'FICHIER_LIST.FILIER_SEQ' la valeur de la sequence pour NomTable (ex: 'ZZZZ.SEQ' => 00000123)</summary>
    ''' <param name="fLstFilSeq">chemin de 'FICHIER_LIST.FILIER_SEQ' (typiquement : "D01/PRM/ADO/LST/FICHIER_LIST.FILIER_SEQ")</param>
    ''' <param name="tabname">la table cible (ex: 'ZZZZ')</param>
    ''' <returns>la valeur sur 8 chiffres (ex: 00000123)</returns>
    Private Function RecupSeqVal(ByVal fLstFilSeq As String, ByVal tabname As String) As String
        ' Codage_8859_1 must be set before this call.
        Dim objReadStream As StreamReader = New StreamReader(fLstFilSeq, Codage_8859_1)
        Dim ligne As String = objReadStream.ReadLine()
        If ligne IsNot Nothing Then ligne = ligne.ToUpper
        Dim tabseq As String = tabname & ".SEQ"
        Const s_NOT_FOUND As String = "WNG_SEQNUMBER_NOT_FOUND"
        Do While ligne IsNot Nothing
            ' The line was upper-cased but tabname was not, so tabname must be given in upper case
            ' to match. IndexOf = 0 means the line starts with "tabname.SEQ".
            If (ligne.IndexOf(tabseq) = 0) Then
                ' In this format the value is on the line after the entry. If the entry is the
                ' file's last line, Nothing is returned instead of the marker.
                Dim seqValue As String = objReadStream.ReadLine()
                objReadStream.Close()
                ' prendre la 2eme ligne (valeur)
                Return (seqValue)
            End If
            ligne = objReadStream.ReadLine()
            If ligne IsNot Nothing Then ligne = ligne.ToUpper
        Loop
        objReadStream.Close()
        ' Only reached when no line starts with the entry.
        Return (s_NOT_FOUND)

    End Function
    ''' <summary>Recupere dans 'FICHIER_LIST.FILIER_SEQ' la valeur de la sequence pour NomTable (ex: 'ZZZZ.SEQ' => 00000123)</summary>
    ''' <param name="fLstFilSeq">chemin de 'FICHIER_LIST.FILIER_SEQ' (typiquement : "D01/PRM/ADO/LST/FICHIER_LIST.FILIER_SEQ")</param>
    ''' <param name="tabname">la table cible (ex: 'ZZZZ')</param>
    ''' <returns>la valeur sur 8 chiffres (ex: 00000123)</returns>
    Private Function RecupSeqValUnix(ByVal fLstFilSeq As String, ByVal tabname As String) As String
        Dim objReadStream As StreamReader = New StreamReader(fLstFilSeq, Codage_8859_1)
        Dim ligne As String = objReadStream.ReadLine()
        If ligne IsNot Nothing Then ligne = ligne.ToUpper
        Dim tabseq As String = tabname & ".SEQ"
        Const s_NOT_FOUND As String = "WNG_SEQNUMBER_NOT_FOUND"
        Do While ligne IsNot Nothing
            If (ligne.IndexOf(tabseq) = 0) Then
                Dim tabseqFields() As String = CType(ligne, String).Split(CType(":", Char))
                objReadStream.Close()
                ' The value is the third colon-separated field, e.g. "ZZZZ.SEQ:x:00000123" gives
                ' 00000123. A matching line with fewer than three fields throws
                ' IndexOutOfRangeException.
                Return (tabseqFields(2))
            End If
            ligne = objReadStream.ReadLine()
            If ligne IsNot Nothing Then ligne = ligne.ToUpper
        Loop
        objReadStream.Close()
        Return (s_NOT_FOUND)
    End Function


#End Region

End Class
