' My.Resources of EpsonRT20, read from "My Project/Resources.resx" through its ResourceManager.
' The licence keys are not part of this source and none is made: the resx ships with no Licenza1
' or Licenza2 entry, so both properties give Nothing and LicenzaUtente refuses every Licenza.
Namespace My.Resources

    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("EpsonRT20.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Licenza1() As String
            Get
                Return ResourceManager.GetString("Licenza1")
            End Get
        End Property

        Friend ReadOnly Property Licenza2() As String
            Get
                Return ResourceManager.GetString("Licenza2")
            End Get
        End Property

    End Module

End Namespace
