Namespace Licensing.Internals

''' <summary>
''' What a key record's two codes say: Reg from the registration key, Act from the activation key.
''' The key cipher is not part of this source, so no code decodes here: a code that is present
''' reads as InvalidCode and every field keeps its unlicensed value (Trial, no install, one seat,
''' no expiry).
''' </summary>
Friend NotInheritable Class KeyBits

    Private ReadOnly key As KeyItem

    Friend Sub New(key As KeyItem)
        Me.key = key
    End Sub

    Friend ReadOnly Property Reg As New RegBits
    Friend ReadOnly Property Act As New ActBits

    Friend Sub Parse()
        Reg.Status = If(String.IsNullOrEmpty(key.RegKey), StatusCode.RegKeyNotFound, StatusCode.RegKeyInvalidCode)
        Act.Status = If(String.IsNullOrEmpty(key.ActKey), StatusCode.ActKeyNotFound, StatusCode.ActKeyInvalidCode)
    End Sub

    ''' <summary>
    ''' An activation key that carries a transfer answer lists the licence as moved off this host:
    ''' it reads as deactivated.
    ''' </summary>
    Friend Function IsListed() As Boolean
        If Act.Result = LicenseActivation.Transfer_06 OrElse Act.Result = LicenseActivation.Transfer_07 Then
            Act.Status = StatusCode.ActKeyDeactivated
        End If
        Return Act.Status = StatusCode.ActKeyDeactivated
    End Function

    Friend NotInheritable Class RegBits
        Friend Property Status As StatusCode = StatusCode.RegKeyNotFound
        Friend ReadOnly Property Edition As RegEditions = RegEditions.Trial
        Friend ReadOnly Property Release As RegReleases
        Friend ReadOnly Property Type As RegTypes
        Friend ReadOnly Property RegInstall As RegInstalls
        Friend ReadOnly Property Number As Integer = 1
        Friend ReadOnly Property DateExpires As Date = Date.MaxValue

        Friend ReadOnly Property IsNetwork As Boolean
            Get
                Return (RegInstall And RegInstallFlags.InsServer) <> 0
            End Get
        End Property
        Friend ReadOnly Property IsVirtualAllowed As Boolean
            Get
                Return (RegInstall And RegInstallFlags.InsVirtual) <> 0
            End Get
        End Property
        Friend ReadOnly Property IsDomain As Boolean
            Get
                Return (RegInstall And RegInstallFlags.InsDomain) <> 0
            End Get
        End Property
        Friend ReadOnly Property IsPerUser As Boolean
            Get
                Return (RegInstall And RegInstallFlags.InsPerUser) <> 0
            End Get
        End Property

        ''' <summary>
        ''' Which identifiers HostReader reads: Azure and domain installs name theirs, otherwise a
        ''' network install reads the share and a local one the machine. No install reads none.
        ''' </summary>
        Friend ReadOnly Property RegHostType As RegHostTypes
            Get
                Select Case True
                    Case (RegInstall And RegInstallFlags.InsAzure) <> 0 : Return RegHostTypes.Azure
                    Case IsDomain : Return RegHostTypes.Domain
                    Case IsNetwork : Return RegHostTypes.Network
                    Case (RegInstall And RegInstallFlags.InsLocal) <> 0 : Return RegHostTypes.Local
                    Case Else : Return 0
                End Select
            End Get
        End Property
    End Class

    Friend NotInheritable Class ActBits
        Friend Property Status As StatusCode = StatusCode.ActKeyNotFound
        Friend ReadOnly Property Hash As String = String.Empty
        Friend ReadOnly Property Idx As Integer
        Friend ReadOnly Property Result As LicenseActivation
    End Class

End Class

End Namespace
