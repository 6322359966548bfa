Imports GDeclaration
Imports GBasicCS
Imports GBasic

Namespace FENDEVOPersist
Public Class ConfigNAC
    Inherits Config

    ''' <summary>
    ''' Adds no settings of its own; the whole configuration goes to Config.
    ''' </summary>
    Sub New(config As GConfig)
        MyBase.New(config)
    End Sub

End Class
End Namespace
