''' <summary>
''' Exercises series browsing end to end. Browse opens a session with the Economics category
''' preference and starts SearchByBrowser through Drive. It then collects each id and attribute
''' table that SearchNext yields until it returns False. Choose builds Drive steps that wait on the
''' picker until its link list holds a label and then select it, so a chain of Choose steps walks
''' the picker page by page. The tests check which ids come back and, for lists that yield nothing,
''' the global code arrays the library fills.
''' </summary>
Public Class BrowseTests

    ''' <summary>Chooses the link with this text in the picker once its page shows it.</summary>
    Private Shared Function Choose(label As String) As (String, Action(Of Form))
        ' The step matches the form by name, and Drive runs each step once, so a choice spread
        ' over two pages needs one Choose per page.
        Return ("DatastreamSeriesPicker", Sub(form)
                                              Dim links As ListBox = Find(Of ListBox)(form, "lstLinks")
                                              ' Links arrive after the page shows, so the step
                                              ' polls for up to 20 seconds and pumps messages so
                                              ' the form can fill its list while this handler
                                              ' holds the UI thread.
                                              Dim deadline As Date = Now.AddSeconds(20)
                                              Do Until links.Items.Contains(label) OrElse Now > deadline
                                                  Application.DoEvents()
                                                  Thread.Sleep(20)
                                              Loop
                                              ' If the label never appears, IndexOf gives -1,
                                              ' which leaves no link selected.
                                              links.SelectedIndex = links.Items.IndexOf(label)
                                          End Sub)
    End Function

    ''' <summary>SearchByBrowser, then SearchNext until False: each id with its attributes.</summary>
    Private Shared Function Browse(ParamArray steps As (String, Action(Of Form))()) As List(Of (Id As String, Attributes As Dictionary(Of String, Object)))
        Dim db = Open("seriescategory:Economics;silent:on")
        Return Drive(Function()
                         Dim found As New List(Of (String, Dictionary(Of String, Object)))
                         Dim attrNames As String = ""
                         db.SearchByBrowser(Nothing, attrNames)
                         Dim id As String = "", attr As Object = Nothing
                         While db.SearchNext(id, attr)
                             found.Add((id, Attributes(attr)))
                         End While
                         ' SearchNext is expected to leave the id empty on its final,
                         ' False-returning call.
                         Assert.Equal("", id)
                         Return found
                     End Function, steps)
    End Function

    <Fact>
    Sub PickingOneSeriesReturnsItWithItsAttributes()
        Dim found = Browse(Choose("Equities"), Choose("VOD - VODAFONE GROUP"))
        Assert.Equal({"VOD"}, found.Select(Function(f) f.Id))
        Assert.Equal(10, found(0).Attributes.Count)
        Assert.Equal("VODAFONE GROUP", found(0).Attributes("FullName"))
    End Sub

    <Fact>
    Sub PickingAllSeriesOfACategoryReturnsEachInTurn()
        Dim found = Browse(Choose("All series"))
        Assert.Equal({"UKCPI", "USGDP"}, found.Select(Function(f) f.Id))
        ' found(1) is the second series, USGDP, so its periodicity is checked here.
        Assert.Equal("QUARTERLY", found(1).Attributes("Periodicity"))
    End Sub

    <Fact>
    Sub UserListIsSkipped()
        Dim found = Browse(Choose("User Portfolios and Lists"), Choose("L#MYLIST - MY WATCH LIST"))
        Assert.Empty(found)
        ' No entry comes back for a user list, but its code is recorded in gretCodes, showing the
        ' pick reached the library.
        Assert.Equal({"L#MYLIST"}, gretCodes)
    End Sub

    <Fact>
    Sub ConstituentListIsRejected()
        Assert.Empty(Browse(Choose("Constituent Lists"), Choose("LFTSE100 - FTSE 100 CONSTITUENTS")))
        Assert.Equal({"LFTSE100"}, gretRejected)
    End Sub

    <Fact>
    Sub ClosingThePickerWithoutAPickReturnsNoEntries()
        ' The first browse makes a full pick. The second closes the picker at once and must yield
        ' no entries even straight after a browse that returned some.
        Browse(Choose("All series"))
        Assert.Empty(Browse(("DatastreamSeriesPicker", Sub(form) form.Close())))
    End Sub

End Class
