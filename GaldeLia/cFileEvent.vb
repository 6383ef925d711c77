''' <summary>
''' History:
''' 2016-04-01 cFileEvent V1.0.0  - (Simple) Implementation
''' </summary>
''' <remarks></remarks>
Public Class cFileEvent


#Region "Constructor-Destructor"

    ''' <summary>
    ''' Copy constructor: copies path, event type and time code from o, so the copy keeps o's time
    ''' stamp rather than taking a new one; the hash is recomputed from the path instead of read
    ''' from o.Hash.
    ''' </summary>
    Sub New(ByVal o As cFileEvent)
        m_sFilePath = o.Path
        m_i64Hash = o.Path.GetHashCode
        m_eFET = o.FET
        m_i64Tc = o.TimeCode
    End Sub

    ''' <summary>
    ''' A Nothing path throws on GetHashCode; the time code is stamped at construction.
    ''' </summary>
    Sub New(ByRef sFilePath As String, ByVal eFET As FileEventType)
        m_sFilePath = sFilePath
        m_i64Hash = sFilePath.GetHashCode
        m_eFET = eFET
        UpdateTimeCode()
    End Sub

#End Region

#Region "Private Area"

    Private ReadOnly m_sFilePath As String
    ''' <summary>
    ''' String.GetHashCode widened to Int64, so values stay within the Int32 range.
    ''' </summary>
    Private ReadOnly m_i64Hash As Int64

    Private m_i64Tc As Int64
    Private m_eFET As FileEventType

#End Region


#Region "Friend Area"

    Public Sub UpdateTimeCode()
        ' UTC ticks keep time codes comparable across local time-zone or daylight-saving shifts.
        m_i64Tc = Now.ToUniversalTime.Ticks
    End Sub

#End Region


#Region "Public Area"

    Public ReadOnly Property Path As String
        Get
            Return m_sFilePath
        End Get
    End Property

    Public ReadOnly Property Hash As Int64
        Get
            Return m_i64Hash
        End Get
    End Property


    Public Property FET As FileEventType
        Get
            Return m_eFET
        End Get
        Set(value As FileEventType)
            m_eFET = value
        End Set
    End Property

    Public ReadOnly Property TimeCode As Int64
        Get
            Return m_i64Tc
        End Get
    End Property


    Public Overrides Function ToString() As String
        Return m_eFET.ToString & " " & m_sFilePath
    End Function

#End Region


End Class
