' Holds one watch rule for a server: the parameter and value names to check, the comparison kind,
' and which alerts to raise (email, audio, visual, plus a sound file). It also keeps state used
' while running: the previous value, a startup flag and a notified flag. SetData reads the seven
' rule settings from a PARAM element's attributes and GetData writes the same seven back, so the
' running state is never saved. Clone copies only those seven settings.
Option Strict Off
Option Explicit On

Public Class MonitoredValue
    Private eComparisonType As eComparison
    Private sParamName, sValueName As String
    Private bEmail, bAudio, bVisual As Boolean
    Private sAudioFile As String
    Private sPrevValue As String
    ''' <summary>
    ''' Starts True, and SetData sets it True again, so a rule that was just loaded or cloned always
    ''' reports StartUp until a caller clears it.
    ''' </summary>
    Private bStartup As Boolean = True
    Private bNotified As Boolean
    Property Notified() As Boolean
        Get
            Notified = bNotified
        End Get
        Set(ByVal Value As Boolean)
            bNotified = Value
        End Set
    End Property
    Property StartUp() As Boolean
        Get
            StartUp = bStartup
        End Get
        Set(ByVal Value As Boolean)
            bStartup = Value
        End Set
    End Property
    Property PreviousValue() As String
        Get
            PreviousValue = sPrevValue
        End Get
        Set(ByVal Value As String)
            sPrevValue = Value
        End Set
    End Property
    Property AudioFile() As String
        Get
            AudioFile = sAudioFile
        End Get
        Set(ByVal Value As String)
            sAudioFile = Value
        End Set
    End Property
    Property Audio() As Boolean
        Get
            Audio = bAudio
        End Get
        Set(ByVal Value As Boolean)
            bAudio = Value
        End Set
    End Property
    Property Visual() As Boolean
        Get
            Visual = bVisual
        End Get
        Set(ByVal Value As Boolean)
            bVisual = Value
        End Set
    End Property
    Property Email() As Boolean
        Get
            Email = bEmail
        End Get
        Set(ByVal Value As Boolean)
            bEmail = Value
        End Set
    End Property
    Property ComparisonType() As eComparison
        Get
            ComparisonType = eComparisonType
        End Get
        Set(ByVal Value As eComparison)
            eComparisonType = Value
        End Set
    End Property
    Property ParamName() As String
        Get
            ParamName = sParamName
        End Get
        Set(ByVal Value As String)
            sParamName = Value
        End Set
    End Property
    Property ValueName() As String
        Get
            ValueName = sValueName
        End Get
        Set(ByVal Value As String)
            sValueName = Value
        End Set
    End Property

    Public Sub SetData(ByVal data As Xml.XmlElement)
        ' Each of the seven attributes must be present, because a missing one gives Nothing and
        ' reading .Value then throws. ComparisonType is stored as integer text, which CInt turns
        ' back into the enum.
        eComparisonType = CInt(data.Attributes("ComparisonType").Value)
        sParamName = data.Attributes("ParamName").Value
        sValueName = data.Attributes("ValueName").Value
        bEmail = CBool(data.Attributes("Email").Value)
        bAudio = CBool(data.Attributes("Audio").Value)
        bVisual = CBool(data.Attributes("Visual").Value)
        sAudioFile = data.Attributes("AudioFile").Value
        ' Set through the property so that a reloaded rule starts over, the same as a new one.
        StartUp = True
    End Sub

    Public Function GetData(ByVal doc As Xml.XmlDocument) As Xml.XmlElement
        Dim e As Xml.XmlElement = doc.CreateElement("PARAM")
        ' The enum is written as its number, for example 2 becomes "2", which matches the CInt in
        ' SetData.
        e.Attributes.Append(CreateAttribute(doc, "ComparisonType", CInt(eComparisonType).ToString))
        e.Attributes.Append(CreateAttribute(doc, "ParamName", sParamName))
        e.Attributes.Append(CreateAttribute(doc, "ValueName", sValueName))
        ' Boolean.ToString writes "True" or "False", which CBool in SetData parses back.
        e.Attributes.Append(CreateAttribute(doc, "Email", bEmail.ToString))
        e.Attributes.Append(CreateAttribute(doc, "Audio", bAudio.ToString))
        e.Attributes.Append(CreateAttribute(doc, "Visual", bVisual.ToString))
        ' AudioFile must not be Nothing when saving, since ToString is called on it.
        e.Attributes.Append(CreateAttribute(doc, "AudioFile", sAudioFile.ToString))
        Return e
    End Function

    ''' <summary>
    ''' The new instance keeps its own defaults for PreviousValue (Nothing), Notified (False) and
    ''' StartUp (True). A clone therefore behaves like a freshly loaded rule, not a copy of this
    ''' rule's running state.
    ''' </summary>
    Public Function Clone() As MonitoredValue
        Dim temp As New MonitoredValue
        With Me
            temp.ComparisonType = .ComparisonType
            temp.ParamName = .ParamName
            temp.ValueName = .ValueName
            temp.Email = .Email
            temp.Visual = .Visual
            temp.Audio = .Audio
            temp.AudioFile = .AudioFile
        End With
        Clone = temp
    End Function

End Class
