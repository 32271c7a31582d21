''' <summary>
''' Exposes one COM-visible method, sVersione, which returns a fixed version string, and repeats the
''' attribute's three identifiers as constants.
''' </summary>
<Microsoft.VisualBasic.ComClass("191d35df-80ab-4b9b-8c2f-71323b1472f2", "fb5c4369-55c7-4ede-89e1-fd53e0eb50a5", "b53e6045-d39a-4e24-a557-35b6cfc22899")>
Public Class clsGen

    Public Const ClassId As String = "191d35df-80ab-4b9b-8c2f-71323b1472f2"
    Public Const InterfaceId As String = "fb5c4369-55c7-4ede-89e1-fd53e0eb50a5"

    Public Const EventsId As String = "b53e6045-d39a-4e24-a557-35b6cfc22899"

    Public Function sVersione() As String
        Return "2.1.0"
    End Function
End Class
