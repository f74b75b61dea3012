''' <summary>
''' Holds one string key and its string value as a plain data object registered under the given COM
''' ProgId; both properties just read and write their private fields.
''' </summary>
<System.Runtime.InteropServices.ProgId("branelorKeyValuePair_NET.branelorKeyValuePair")> Public Class branelorKeyValuePair

        Private sKey As String
        Private sValue As String

        Public Property Key() As String
            Get
                Key = sKey
            End Get
            Set(ByVal Value As String)
                sKey = Value
            End Set
        End Property

        Public Property Value() As String
            Get
                Value = sValue
            End Get
            Set(ByVal Value As String)
                sValue = Value
            End Set
        End Property

    End Class
