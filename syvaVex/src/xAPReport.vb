' Holds one record's fields as read/write properties over private backing fields, with no
' validation or conversion on any of them. Setting MsgID, DBName or Value also stamps LastDate
' with the local clock, while every other setter only stores its argument. Because LastDate can
' also be written directly, the order of assignments matters: a LastDate set before one of those
' three properties is overwritten, and one set after survives.
Imports system.data.SqlClient

Friend Class xAPReport

    Private bAccept As Boolean
    Private bReject As Boolean
    Private bHighRate As Boolean
    Private sIndex As String
    Private sDC As String
    Private sFunctionType As String
    Private sName As String
    Private sSource As String
    Private sLocation As String
    Private bControllable As Boolean
    Private dDetectedDate As Date
    ''' <summary>
    ''' Written by the LastDate setter and as a side effect of the MsgID, DBName and Value setters;
    ''' it stays at Date's default until one of them runs.
    ''' </summary>
    Private dLastDate As Date
    Private sValue As String
    Private sChannel As String
    Private bView As Boolean
    Private sSubaddress As String
    Private sMsgID As String
    Private sDBName As String

    Property Source() As String
        Get
            Return sSource
        End Get
        Set(ByVal Value As String)
            sSource = Value
        End Set
    End Property

    Property MsgID() As String
        Get
            Return sMsgID
        End Get
        Set(ByVal Value As String)
            ' The stamp is taken even when the new text equals the old one, so it records when the
            ' assignment happened, not when the content changed.
            dLastDate = Now
            sMsgID = Value
        End Set
    End Property

    Property DBName() As String
        Get
            Return sDBName
        End Get
        Set(ByVal Value As String)
            dLastDate = Now
            sDBName = Value
        End Set
    End Property

    Property Value() As String
        Get
            Return sValue
        End Get
        Set(ByVal Value As String)
            dLastDate = Now
            ' Inside this setter the name Value refers to the parameter, not the property, so this
            ' stores the incoming string rather than calling the property again.
            sValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike LastDate, nothing else writes this field; it keeps whatever the caller assigns, or
    ''' Date's default if it is never set.
    ''' </summary>
    Property DetectedDate() As Date
        Get
            Return dDetectedDate
        End Get
        Set(ByVal Value As Date)
            dDetectedDate = Value
        End Set
    End Property

    Property LastDate() As Date
        Get
            Return dLastDate
        End Get
        Set(ByVal Value As Date)
            dLastDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Accept and Reject are stored separately and nothing here keeps them exclusive, so both can
    ''' be True at once.
    ''' </summary>
    Property Accept() As Boolean
        Get
            Return bAccept
        End Get
        Set(ByVal Value As Boolean)
            bAccept = Value
        End Set
    End Property

    Property Reject() As Boolean
        Get
            Return bReject
        End Get
        Set(ByVal Value As Boolean)
            bReject = Value
        End Set
    End Property

    ''' <summary>
    ''' HighRate, View and Controllable default to False until a caller assigns them.
    ''' </summary>
    Property HighRate() As Boolean
        Get
            Return bHighRate
        End Get
        Set(ByVal Value As Boolean)
            bHighRate = Value
        End Set
    End Property

    Property View() As Boolean
        Get
            Return bView
        End Get
        Set(ByVal Value As Boolean)
            bView = Value
        End Set
    End Property

    Property Controllable() As Boolean
        Get
            Return bControllable
        End Get
        Set(ByVal Value As Boolean)
            bControllable = Value
        End Set
    End Property

    ''' <summary>
    ''' Index, DC, Subaddress, Location, Channel, Name and FunctionType are plain strings that stay
    ''' Nothing until assigned.
    ''' </summary>
    Property Index() As String
        Get
            Return sIndex
        End Get
        Set(ByVal Value As String)
            sIndex = Value
        End Set
    End Property

    Property DC() As String
        Get
            Return sDC
        End Get
        Set(ByVal Value As String)
            sDC = Value
        End Set
    End Property

    Property Subaddress() As String
        Get
            Return sSubaddress
        End Get
        Set(ByVal Value As String)
            sSubaddress = Value
        End Set
    End Property

    Property Location() As String
        Get
            Return sLocation
        End Get
        Set(ByVal Value As String)
            sLocation = Value
        End Set
    End Property

    Property Channel() As String
        Get
            Return sChannel
        End Get
        Set(ByVal Value As String)
            sChannel = Value
        End Set
    End Property

    Property Name() As String
        Get
            Return sName
        End Get
        Set(ByVal Value As String)
            sName = Value
        End Set
    End Property

    Property FunctionType() As String
        Get
            Return sFunctionType
        End Get
        Set(ByVal Value As String)
            sFunctionType = Value
        End Set
    End Property

End Class
