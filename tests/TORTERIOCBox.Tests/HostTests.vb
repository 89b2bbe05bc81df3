Imports System.Globalization
Imports Bricscad.ApplicationServices
Imports TORTERIO.CBox
Imports TORTERIO.TORTERIOTools

''' <summary>The items as the host lists and runs them.</summary>
Public Class HostTests

    ''' <summary>
    ''' Builds a fresh instance of every exported type in the plug-in assembly that is assignable to
    ''' CBoxBase, each through its parameterless constructor, so a call made after a culture change
    ''' gets new objects.
    ''' </summary>
    Private Shared Function Items() As List(Of CBoxBase)
        Return GetType(AcScriptObjects_CARPET_BlockToLayout).Assembly.GetExportedTypes.
            Where(Function(t) GetType(CBoxBase).IsAssignableFrom(t)).
            Select(Function(t) CType(Activator.CreateInstance(t), CBoxBase)).ToList
    End Function

    <Fact>
    Public Sub HostListsBothItemsInTheUserLanguage()
        ' The UI culture is saved here and restored in Finally, so a failed assertion doesn't
        ' leave later tests running in German or French.
        Dim saved = CultureInfo.CurrentUICulture
        Try
            CultureInfo.CurrentUICulture = New CultureInfo("de-AT")
            Dim german = Items()
            ' Exactly two items are expected, so exporting another CBoxBase type from the assembly
            ' changes this count.
            Assert.Equal(2, german.Count)
            Assert.All(german, Sub(i) Assert.Equal("Benutzerspezifisch CARPET", i.AcScriptItemGroupName))
            Assert.Contains(german, Function(i) i.AcScriptItemName = "Wagenblöcke einfügen und jeweils Teppiche zuweisen.")
            Assert.Contains(german, Function(i) i.AcScriptItemDescriptionsLong.StartsWith("Für jede (selektierte) Blockeinfügung"))
            ' The test expects a culture without German texts, here French, to give the English
            ' names and descriptions.
            CultureInfo.CurrentUICulture = New CultureInfo("fr-FR")
            Dim english = Items()
            Assert.Contains(english, Function(i) i.AcScriptItemName_DISPLAY = "Layout creation for Block-Insertions, import matching layout from template.")
            Assert.All(english, Sub(i)
                                    Assert.StartsWith("User specific CARPET: " & vbNewLine, i.AcScriptItemDescription)
                                    Assert.True(i.initAssembly("plugin.dll"))
                                    Assert.True(i.AcScriptItemEnabled)
                                    Assert.Equal("CARPET,TORTERIO_*", i.ModuleLimitedToCompanies)
                                    Assert.Equal("CBox_Advanced", i.TORTERIORegAppName)
                                    Assert.Equal("5930", i.TORTERIORegAppID)
                                    Assert.Equal("2021-12-04", i.DateFunctionLastUpdate)
                                End Sub)
        Finally
            CultureInfo.CurrentUICulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub ExecuteFunctionIsRefusedByTheLicenceCheck()
        ' A new document is opened for the items to run against.
        Dim doc = Application.DocumentManager.Add("")
        ' Counting open forms before the loop lets the last assertion show that refused runs leave
        ' no window behind.
        Dim openWindows = System.Windows.Forms.Application.OpenForms.Count
        For Each item In Items()
            ' The last message ID is read before the run, so the printout below starts after it
            ' and covers this item's refusal message.
            Dim lastId = TORTERIOMessaging.MessagesLastID()
            Assert.False(item.executeFunction(doc))
            Dim output As New IO.StringWriter
            Dim saved = Console.Out
            Console.SetOut(output)
            TORTERIOMessaging.MessagesShow(lastId)
            Console.SetOut(saved)
            Assert.Contains("Module not activated (CBox_Advanced/TORTERIOCBox)", output.ToString)
        Next
        Assert.Equal(openWindows, System.Windows.Forms.Application.OpenForms.Count)
    End Sub

End Class
