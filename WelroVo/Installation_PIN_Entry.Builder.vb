Imports WelroVo.Core
Partial Public Class Installation_PIN_Entry

    ''' <summary>
    ''' One card's record: the PIN stored for a UID, plus the times and status of the last attempt;
    ''' null times mean no attempt has been recorded.
    ''' </summary>
    Public Class SdcPinInfo
        Public Property PIN As String
        Public Property UID As String
        Public Property LastSuccessTime As Date?
        Public Property LastFailTime As Date?

        Public Property LastStatus As String
    End Class

    Public Class SdcPinController

        ''' <summary>
        ''' Keyed by UID and shared by every caller, since the property is Shared.
        ''' </summary>
        Public Shared Property SdcPinInfoList As Dictionary(Of String, SdcPinInfo) = New Dictionary(Of String, SdcPinInfo)

        Public Shared Property SdcPinHistory As List(Of SdcPinInfo) = New List(Of SdcPinInfo)


        Public Shared Sub Load()


        End Sub

        ''' <summary>
        ''' Only the first PIN saved for a UID is kept; a later call for the same UID with a
        ''' different PIN leaves the stored entry unchanged.
        ''' </summary>
        Public Shared Sub Save(UID As String, PIN As String)

            If Not SdcPinInfoList.ContainsKey(UID) Then
                SdcPinInfoList.Add(UID, New SdcPinInfo() With {.UID = UID, .PIN = PIN})
            End If


        End Sub

        Public Shared Sub Verify(UID As String, PIN As String)

            Dim fix As ISDCFixture = FixtureResolver.GetFixture(False)

            ' Availability is checked with the PIN held in the shared configuration, not with the
            ' PIN argument.
            If fix.IsAvailable(AppConfiguration.GetInstance().PIN) Then

                Try

                Catch ex As Exception
                End Try

            End If


        End Sub


    End Class

End Class
