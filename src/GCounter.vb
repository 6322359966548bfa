''' <summary>
''' Counter class
''' </summary>
Public Class GCounter

#Region " Constructors "
    Public Sub New(ByVal Key As String,
                   ByVal value As Integer)
        CKey.Value = Key
        CValue = value
    End Sub

    ' CValue starts at 0 when the parameterless constructor is used.
    Public Sub New()

    End Sub
#End Region ' Constructors

    Public CKey As New GBasic.GBString
    Public CValue As Integer = 0

    ''' <summary>
    ''' Add new caunter
    ''' </summary>
    ''' <param name="mdb">connection</param>
    ''' <param name="GCommit">commit flag</param>
    ''' <returns>success state</returns>
    Public Function AddNew(ByVal mdb As GBasic.GMDB,
                           ByVal GCommit As Boolean) As Boolean
        ' Inserts the counter through the given connection, which lets it join that connection's
        ' transaction.
        AddNew = GGlobal.MCounter.AddNew(Me, mdb, GCommit)
    End Function

    ''' <summary>
    ''' Update counter
    ''' </summary>
    ''' <param name="mdb">connection</param>
    ''' <param name="GCommit">commmit flag</param>
    ''' <returns>success state</returns>
    Public Function Update(ByVal mdb As GBasic.GMDB,
                           ByVal GCommit As Boolean) As Boolean
        ' Writes the current CValue for CKey.
        Update = GGlobal.MCounter.Update(Me, mdb, GCommit)
    End Function

    ''' <summary>
    ''' Find counter bey key
    ''' </summary>
    ''' <param name="Key">counter key</param>
    ''' <param name="mdb">connection</param>
    ''' <returns>success state</returns>
    Public Overloads Function Find(ByVal Key As GBasic.GBString,
                                   ByVal mdb As GBasic.GMDB) As Boolean
        ' On success, CKey and CValue are loaded from the stored counter that matches Key.
        Find = GGlobal.MCounter.Find(Key, mdb, Me)
    End Function
End Class
