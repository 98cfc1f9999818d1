Namespace RalmeLix.Tests

''' <summary>The dashboard window and the jobs that start in it.</summary>
Public Class DashboardTests

    <Fact>
    Public Sub J1_WindowShowsBuiltInGroupsWithTheirEmptyTexts()
        Using home As New TestHome()
            home.SaveSettings()
            Using form = Ui.OpenDashboard()
                Dim rows = Ui.Rows(form)
                Assert.Equal("▼  ZENVINOR PROGRAMS", rows(0))
                Assert.StartsWith("No ZenviNor programs yet.", rows(1))
                Assert.Equal("▼  EPLAN", rows(2))
                Assert.StartsWith("No EPLAN installation found", rows(3))
                Assert.Equal("▼  MY SHORTCUTS", rows(4))
                Assert.StartsWith("No shortcuts folder chosen yet.", rows(5))
                Assert.Equal("RalmeLix", form.Text)
            End Using
        End Using
    End Sub

End Class

End Namespace
