' Stand-in for the maker's base library AccVbLib: language texts (cMultiLang), name=value lists
' (cStringDic) and encryption on demand (cEncryptOnDemand).
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace AccVbLib

    ''' <summary>
    ''' Texts of a language file: a line "Version=x.y.z.w" and lines "id=text". Without the file, or
    ''' with one older than the minimum version (an error then), the defaults stay in force.
    ''' </summary>
    Public Class cMultiLang
        Private ReadOnly m_dicTexts As New Dictionary(Of Integer, String)

        Public Sub New(ByVal sFilePath As String, ByVal sMinVersion As String, ByVal bErrMsg As Boolean)
            If Not File.Exists(sFilePath) Then Exit Sub
            Dim dicTexts As New Dictionary(Of Integer, String)
            Dim sVersion As String = ""
            For Each sLine As String In File.ReadAllLines(sFilePath, AccVb_Encoding)
                Dim iPos As Integer = InStr(sLine, "=")
                If iPos < 2 Then Continue For
                Dim sKey As String = Trim(Left(sLine, iPos - 1))
                Dim iId As Integer
                If String.Equals(sKey, "Version", StringComparison.OrdinalIgnoreCase) Then
                    sVersion = Trim(Mid(sLine, iPos + 1))
                ElseIf Integer.TryParse(sKey, iId) Then
                    dicTexts(iId) = Mid(sLine, iPos + 1)
                End If
            Next
            Dim vFile As Version = Nothing
            If Not Version.TryParse(sVersion, vFile) OrElse vFile < New Version(sMinVersion) Then
                If bErrMsg Then AccVb_AppError("MultiLang", "Language file '" & sFilePath & "' has version '" & sVersion & "', at least " & sMinVersion & " is needed")
                Exit Sub
            End If
            m_dicTexts = dicTexts
        End Sub

        ''' <summary>
        ''' The file's text for the id, else the default; %0, %1... take the values, \n and \r
        ''' become line breaks.
        ''' </summary>
        Public Function GetText(ByVal iId As Integer, ByVal sDefault As String, ByVal ParamArray aoValues() As Object) As String
            Dim sText As String = Nothing
            If Not m_dicTexts.TryGetValue(iId, sText) Then sText = sDefault
            If aoValues IsNot Nothing Then
                For i As Integer = aoValues.Length - 1 To 0 Step -1
                    sText = sText.Replace("%" & i, CStr(aoValues(i)))
                Next
            End If
            Return sText.Replace("\n", vbLf).Replace("\r", vbCr)
        End Function
    End Class

    ''' <summary>
    ''' Name=value lines, one parameter a line.
    ''' </summary>
    Public Class cStringDic
        Implements IDisposable

        Public Class cMergeResult
            Public Changed As Boolean
        End Class

        Public Event evChanged(ByVal sender As Object)
        Public Event evParamChanged(ByVal sender As Object, ByVal sParamName As String, ByVal sParamValue As String)

        Private ReadOnly m_lsNames As New List(Of String)
        Private ReadOnly m_dicValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(Optional ByVal sList As String = "")
            Me.sList = sList
        End Sub

        Public ReadOnly Property ItemSeparator As String
            Get
                Return vbCrLf
            End Get
        End Property

        Public Property sList As String
            Get
                Return Join(m_lsNames.Select(Function(s) s & "=" & m_dicValues(s)).ToArray, ItemSeparator)
            End Get
            Set(value As String)
                m_lsNames.Clear() : m_dicValues.Clear()
                For Each sLine As String In Split(Replace(If(value, ""), vbCrLf, vbLf), vbLf)
                    Dim iPos As Integer = InStr(sLine, "=")
                    If iPos > 1 Then Store(Left(sLine, iPos - 1), Mid(sLine, iPos + 1))
                Next
            End Set
        End Property

        Private Sub Store(ByVal sName As String, ByVal sValue As String)
            If Not m_dicValues.ContainsKey(sName) Then m_lsNames.Add(sName)
            m_dicValues(sName) = sValue
        End Sub

        Public Sub SetValue(ByVal sName As String, ByVal sValue As String)
            Store(sName, If(sValue, ""))
        End Sub

        Public Function GetValue(ByVal sName As String, Optional ByVal sDefault As String = "") As String
            Dim sValue As String = Nothing
            Return If(m_dicValues.TryGetValue(sName, sValue), sValue, sDefault)
        End Function

        Public Function ExistValue(ByVal sName As String) As Boolean
            Return m_dicValues.ContainsKey(sName)
        End Function

        Public Function GetParamNames() As String()
            Return m_lsNames.ToArray
        End Function

        ''' <summary>
        ''' Takes the other list's values (new ones always, differing ones with bOverwrite) and, with
        ''' bRemoveMissing, drops names the other list lacks. With bRaiseEvents each change raises
        ''' evParamChanged and a changed list evChanged.
        ''' </summary>
        Public Function Merge(ByVal oOther As cStringDic, ByVal bOverwrite As Boolean, ByVal bRaiseEvents As Boolean, ByVal bRemoveMissing As Boolean) As cMergeResult
            Dim oResult As New cMergeResult
            For Each sName As String In oOther.GetParamNames
                Dim sValue As String = oOther.GetValue(sName)
                If Not ExistValue(sName) OrElse (bOverwrite AndAlso GetValue(sName) <> sValue) Then
                    Store(sName, sValue)
                    oResult.Changed = True
                    If bRaiseEvents Then RaiseEvent evParamChanged(Me, sName, sValue)
                End If
            Next
            If bRemoveMissing Then
                For Each sName As String In GetParamNames()
                    If Not oOther.ExistValue(sName) Then
                        m_lsNames.Remove(sName) : m_dicValues.Remove(sName)
                        oResult.Changed = True
                    End If
                Next
            End If
            If oResult.Changed AndAlso bRaiseEvents Then RaiseEvent evChanged(Me)
            Return oResult
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' With a key, Encode encrypts (AES with a key derived from it) behind a marker; Decode reads
    ''' that back and passes plain data through.
    ''' </summary>
    Public Class cEncryptOnDemand
        Implements IDisposable

        Public Enum eEncryptionMethod
            NONE = 0
            AES = 1
        End Enum

        Private Shared ReadOnly sh_abyMarker As Byte() = Encoding.ASCII.GetBytes("AESv1:")
        Private ReadOnly m_abyKey As Byte()

        Public Sub New(Optional ByVal sKey As String = Nothing, Optional ByVal bForceEncryption As Boolean = False, Optional ByVal em As eEncryptionMethod = eEncryptionMethod.NONE)
            If Len(sKey) Then
                Using sha As SHA256 = SHA256.Create()
                    m_abyKey = sha.ComputeHash(Encoding.UTF8.GetBytes(sKey))
                End Using
            End If
        End Sub

        Public ReadOnly Property IsEncrypted As Boolean
            Get
                Return m_abyKey IsNot Nothing
            End Get
        End Property

        Public Function Encode(ByVal aby() As Byte) As Byte()
            If Not IsEncrypted OrElse aby Is Nothing Then Return aby
            Using aes As Aes = Aes.Create()
                aes.Key = m_abyKey
                aes.GenerateIV()
                Dim abyCipher() As Byte = aes.CreateEncryptor.TransformFinalBlock(aby, 0, aby.Length)
                Return sh_abyMarker.Concat(aes.IV).Concat(abyCipher).ToArray
            End Using
        End Function

        Public Function Decode(ByVal aby() As Byte) As Byte()
            If aby Is Nothing OrElse Not IsEncrypted OrElse aby.Length < sh_abyMarker.Length + 16 OrElse
               Not aby.Take(sh_abyMarker.Length).SequenceEqual(sh_abyMarker) Then Return aby
            Using aes As Aes = Aes.Create()
                aes.Key = m_abyKey
                aes.IV = aby.Skip(sh_abyMarker.Length).Take(16).ToArray
                Dim iStart As Integer = sh_abyMarker.Length + 16
                Return aes.CreateDecryptor.TransformFinalBlock(aby, iStart, aby.Length - iStart)
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
