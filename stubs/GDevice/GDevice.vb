' Stand-in for GDevice, the maker's device layer (chip readers and encoders are not rebuilt). It
' keeps what the library asks of it: its start-up and the list of chip manufacturers, read from
' GPATH\INI\GDevice.ini, [Manufacturers] <numeric code>=<label>.
Namespace GDevice
    Public Class GDevGlobal
        Private Shared ReadOnly _dev As New GGDevice

        Public ReadOnly Property GDev As GGDevice
            Get
                Return _dev
            End Get
        End Property
    End Class

    Public Class GGDevice
        ''' <summary>Needs GB's paths, where the device settings are read from.</summary>
        Public Function Init() As Boolean
            Return Not String.IsNullOrEmpty(New GBasic.GBGlobal().GB.GPath)
        End Function

        Public Function MakeItemListManufacturers(sorted As Boolean) As GBasic.GItemList
            Dim list As New GBasic.GItemList(False, sorted)
            Dim keys = New GBasic.GConfig(New GBasic.GBGlobal().GB.GPath & "\INI\GDevice.ini").ReadSection("Manufacturers")
            If keys IsNot Nothing Then
                For Each k In keys
                    list.Add(New GBasic.GItem With {.Code = k.Key, .Label = k.Value})
                Next
            End If
            Return list
        End Function
    End Class
End Namespace
