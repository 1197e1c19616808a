' Wraps the AutoCAD plotting API to read and adapt plot settings and to run single-sheet plots.
' Query helpers read page setups, layouts, media and style tables. Preparation helpers move a
' PlotSettings to another device, paper, space or orientation. RunPlot chains them: it clones the
' settings to match the current layout's space and snaps the media to the device. It then
' validates through IsPlotToFile and CollectPlotInfo, prepares the output path, waits for the plot
' engine and plots one page, logging to a results list. Shared state is the activation flag
' required by NewPlotSettings and RunPlot, plus two media-name caches that only
' GetPapersizes_ClearSaveData resets.
#Region "Imports"

Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.PlottingServices

#End Region


Public Module Plot

    ''' <summary>
    ''' Module-wide gate that starts False and is set only by Activate. While it is False,
    ''' NewPlotSettings returns Nothing and RunPlot returns False.
    ''' </summary>
    Friend _isActive As Boolean
    ''' <summary>
    ''' Only a matching string sets the flag. A non-matching call leaves it as it was, so nothing
    ''' here ever clears it once set.
    ''' </summary>
    Public Sub Activate(ByVal Password As String)
        If Password = "CAD2013" Then
            _isActive = True
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the drawing uses named (STB) plot styles. For the database in
    ''' Commons1.ThisDatabase, or when db is Nothing, it reads PSTYLEMODE, where "0" means named; if
    ''' reading fails it returns False. For any other database it negates PlotStyleMode, which is
    ''' True for color-dependent styles.
    ''' </summary>
    Public Function IsSTB(Optional ByVal db As Database = Nothing) As Boolean
        Dim mb As Boolean
        If db Is Nothing OrElse db = Commons1.ThisDatabase Then
            Try
                Dim st As String = Application.GetSystemVariable("PSTYLEMODE").ToString
                ' The second "=" is a comparison, so mb becomes True only for the string "0".
                mb = st = "0"
            Catch
                mb = False
            End Try
        Else
            Return Not db.PlotStyleMode
        End If
        Return mb
    End Function
    ''' <summary>
    ''' Splits the validator's style sheet list by extension, compared in upper case. With stb False
    ''' every entry not ending in .STB is returned, e.g. "mono.ctb"; with stb True only .STB entries
    ''' are returned. The validator's list order is kept.
    ''' </summary>
    Public Function GetPlotStyleNames(Optional stb As Boolean = False) As String()

        Dim psv As PlotSettingsValidator = PlotSettingsValidator.Current
        Dim pslst As Specialized.StringCollection = psv.GetPlotStyleSheetList
        Dim l As List(Of String) = New List(Of String)
        For Each s As String In pslst
            Dim b As Boolean = s.ToUpper.EndsWith(".STB")
            If b = stb Then l.Add(s)
        Next
        Return l.ToArray
    End Function
    Public Function PlotIsInProcess() As Boolean
        ' True whenever the plot factory reports any state other than NotPlotting, foreground or
        ' background.
        Return PlotFactory.ProcessPlotState <> ProcessPlotState.NotPlotting
    End Function

    ''' <summary>
    ''' Collects named page setups from the plot settings dictionary, then, unless nolayouts is set,
    ''' the layouts themselves. The returned list holds model-space entries first, then paper-space
    ''' ones, each in dictionary order. With nocopy False each entry is a new in-memory copy that
    ''' outlives the transaction, and layout copies are renamed "-Name-". With nocopy True the
    ''' objects are those opened in the transaction and are only usable while it stays open. Any
    ''' exception silently ends collection and returns what was gathered; a Nothing db gives an
    ''' empty list.
    ''' </summary>
    Public Function GetPlotSettings(ByVal db As Database, Optional ByVal nolayouts As Boolean = False, Optional ByVal nocopy As Boolean = False, Optional tran As Transaction = Nothing) As List(Of PlotSettings)
        Dim ll As New List(Of PlotSettings)
        Dim mo As New List(Of PlotSettings)
        If db Is Nothing Then Return ll
        Dim ps As PlotSettings
        Dim ps0 As PlotSettings
        Dim lay As Layout
        Dim dwg As AcadDrawing
        ' bmine records that this method created the transaction, so only then does the Finally
        ' block dispose it.
        Dim bmine As Boolean = False
        If tran Is Nothing Then
            tran = Commons1.NewTrans(db)
            bmine = True
        End If
        dwg = New AcadDrawing(db, tran)

        Dim psv As PlotSettingsValidator = PlotSettingsValidator.Current
        Try
            Dim psdict As DBDictionary = TryCast(tran.GetObject(dwg.Database.PlotSettingsDictionaryId, OpenMode.ForRead), DBDictionary)
            For Each p As DBDictionaryEntry In psdict
                ps0 = tran.GetObject(p.Value, OpenMode.ForRead)
                If nocopy Then
                    ps = ps0
                Else
                    ' ModelType is fixed at construction, so the copy must be created with the
                    ' source's type before CopyFrom.
                    ps = New PlotSettings(ps0.ModelType)
                    ps.CopyFrom(ps0)
                End If
                If ps.ModelType Then
                    ll.Add(ps)
                Else
                    mo.Add(ps)
                End If
            Next
            If Not nolayouts Then
                psdict = dwg.Layouts(OpenMode.ForRead)
                For Each p As DBDictionaryEntry In psdict
                    lay = tran.GetObject(p.Value, OpenMode.ForRead)
                    If nocopy Then
                        ' A Layout derives from PlotSettings, so with nocopy it goes into the list
                        ' as the database object itself.
                        ps = lay
                    Else
                        ps = New PlotSettings(lay.ModelType)
                        ps.CopyFrom(lay)
                        ' The dashes mark entries that came from layouts rather than from named
                        ' page setups.
                        ps.PlotSettingsName = "-" & lay.LayoutName & "-"
                    End If
                    If ps.ModelType Then
                        ll.Add(ps)
                    Else
                        mo.Add(ps)
                    End If
                Next
            End If
        Catch
        Finally
            If bmine Then tran.Dispose()
        End Try

        ' Paper-space entries are appended after all model-space entries from both sources.
        ll.AddRange(mo)
        Return ll
    End Function
    ''' <summary>
    ''' Returns Nothing while inactive. When Plotter is given, the device is set with no media name;
    ''' failures from the validator propagate to the caller.
    ''' </summary>
    Public Function NewPlotSettings(ByVal modeltype As Boolean, Optional ByVal db As Database = Nothing, Optional ByVal Plotter As String = Nothing) As PlotSettings
        If Not _isActive Then Return Nothing
        Dim ps As PlotSettings
        ps = New PlotSettings(modeltype)

        If Plotter IsNot Nothing Then
            Dim psv As PlotSettingsValidator = PlotSettingsValidator.Current
            psv.SetPlotConfigurationName(ps, Plotter, Nothing)
        End If
        Return ps
    End Function
    ''' <summary>
    ''' Returns ps's canonical media name if the device offers it. Otherwise it tries each of the
    ''' device's media on a scratch settings object and keeps the closest paper size, comparing
    ''' against both the size and its swapped width/height. A candidate counts only if its distance
    ''' is under a quarter of ps's paper diagonal. Example: 210x297 has a diagonal of about 363.7,
    ''' so the limit is about 90.9; 215.9x279.4 is about 18.6 away and qualifies. Returns Nothing if
    ''' no candidate qualifies.
    ''' </summary>
    Public Function FindSimilarPapersizes(ByVal ps As PlotSettings, ByVal PlotterName As String, Optional ByVal logthis As Boolean = True) As String
        Dim psv As PlotSettingsValidator = PlotSettingsValidator.Current
        Dim pssim As PlotSettings
        Dim mediafound As String
        Dim medialist As System.Collections.Specialized.StringCollection
        Try
            pssim = NewPlotSettings(ps.ModelType, Nothing, PlotterName)
        Catch ex As Exception
            ' Only an exception is wrapped here. If NewPlotSettings returns Nothing because the
            ' module is inactive, nothing is thrown at this point.
            Throw New Exception(vbCrLf & "### Plottername not found! (" & PlotterName & "): " & ex.Message)
        End Try
        mediafound = Nothing
        ' The lists must be refreshed for the device just set on pssim, or the media list could
        ' belong to another device.
        psv.RefreshLists(pssim)

        medialist = psv.GetCanonicalMediaNameList(pssim)
        If medialist.Contains(ps.CanonicalMediaName) Then Return ps.CanonicalMediaName
        ' A negative actdif means no candidate has been accepted yet; actlen is the diagonal of
        ' ps's paper size.
        Dim actdif As Double = -1.0
        Dim actlen As Double = 0.0
        Dim dif As Double = 0.0
        With ps.PlotPaperSize
            actlen = .GetDistanceTo(New Point2d(0, 0))
        End With
        For Each mi As String In medialist
            Try
                ' Setting each candidate media on pssim updates its PlotPaperSize. Media the
                ' validator rejects throw and are skipped by the empty Catch.
                psv.SetCanonicalMediaName(pssim, mi)
                With pssim.PlotPaperSize
                    dif = .GetDistanceTo(ps.PlotPaperSize)
                    ' The swapped comparison lets a landscape media match a portrait request, e.g.
                    ' 297x210 against 210x297 gives 0.
                    dif = Math.Min(dif, .GetDistanceTo(New Point2d(ps.PlotPaperSize.Y, ps.PlotPaperSize.X)))
                End With
                If dif < (actlen / 4.0) Then
                    If actdif < 0.0 Then
                        actdif = dif
                        mediafound = mi
                    Else
                        If actdif > dif Then
                            actdif = dif
                            mediafound = mi
                        End If
                    End If
                End If
            Catch
            End Try
            ' A match within 0.001 counts as exact, so the remaining media are not tried.
            If actdif >= 0.0 Then
                If actdif < 0.001 Then Exit For
            End If
        Next
        Return mediafound
    End Function
    ''' <summary>
    ''' Key "canonical_@device" maps to the locale name. The reverse dictionary below maps
    ''' "device_@locale" to the canonical name. Entries are never invalidated except by
    ''' GetPapersizes_ClearSaveData.
    ''' </summary>
    Private _media_frompapersize As New Dictionary(Of String, String)
    Private _papersize_frommedia As New Dictionary(Of String, String)
    Public Sub GetPapersizes_ClearSaveData()
        ' Fresh dictionaries drop every cached pair for all devices at once.
        _media_frompapersize = New Dictionary(Of String, String)
        _papersize_frommedia = New Dictionary(Of String, String)
    End Sub
    ''' <summary>
    ''' Finds medianame's index in the device's canonical list and asks the validator for the locale
    ''' name at that same index. An empty locale name falls back to the canonical one. Both caches
    ''' are filled on success. When the name is absent "??" is returned and not cached, so later
    ''' calls scan again.
    ''' </summary>
    Public Function GetPapersizeLocale(ByVal medianame As String, ByVal ps As PlotSettings) As String
        Dim retpapername As String = "??"
        Dim sk As String = medianame & "_@" & ps.PlotConfigurationName
        If _media_frompapersize.ContainsKey(sk) Then Return _media_frompapersize(sk)
        Dim psv As PlotSettingsValidator = PlotSettingsValidator.Current
        psv.RefreshLists(ps)
        Dim i As Integer = 0
        Dim PaperSizes As System.Collections.Specialized.StringCollection = psv.GetCanonicalMediaNameList(ps)

        For Each s As String In PaperSizes
            If s = medianame Then
                retpapername = psv.GetLocaleMediaName(ps, i)
                If String.IsNullOrEmpty(retpapername) Then retpapername = medianame
                _media_frompapersize(sk) = retpapername
                ' sk is rebuilt in the reverse key order so that GetPapersizeMediaName can find
                ' this pair without scanning.
                sk = ps.PlotConfigurationName & "_@" & retpapername
                _papersize_frommedia(sk) = medianame
                Return retpapername
            End If
            i = i + 1
        Next
        Return retpapername
    End Function
    ''' <summary>
    ''' Reverse lookup from a locale name to a canonical name, by comparing the locale name at each
    ''' index. Unlike GetPapersizeLocale it does not call RefreshLists first. It returns "??"
    ''' without caching when nothing matches.
    ''' </summary>
    Public Function GetPapersizeMediaName(ByVal localname As String, ByVal ps As PlotSettings) As String
        Dim sk As String = ps.PlotConfigurationName & "_@" & localname
        If _papersize_frommedia.ContainsKey(sk) Then Return _papersize_frommedia(sk)
        Dim psv As PlotSettingsValidator = PlotSettingsValidator.Current
        Dim i As Integer = 0
        Dim PaperSizes As System.Collections.Specialized.StringCollection = psv.GetCanonicalMediaNameList(ps)

        For Each s As String In PaperSizes
            If localname = psv.GetLocaleMediaName(ps, i) Then
                _papersize_frommedia(sk) = s
                Return s
            End If
            i = i + 1
        Next
        Return "??"
    End Function
    ''' <summary>
    ''' Returns the device's canonical media names, using paper-space settings, and sets
    ''' localPaperSizes to a new list of the matching locale names at the same indexes. Throws when
    ''' no active database is found. Every lookup also fills the module caches.
    ''' </summary>
    Public Function GetPapersizes(ByVal PlotterName As String, ByRef localPaperSizes As List(Of String)) As List(Of String)

        If Commons1.ThisDatabase Is Nothing Then Throw New Exception("No ACTIVE Document found")
        Dim ps As PlotSettings
        ps = NewPlotSettings(False, Nothing, PlotterName)
        Dim ll As List(Of String) = New List(Of String)
        Dim psv As PlotSettingsValidator = PlotSettingsValidator.Current
        Try
            psv.RefreshLists(ps)
            Dim PaperSizes As System.Collections.Specialized.StringCollection = psv.GetCanonicalMediaNameList(ps)
            ' The ByRef list is replaced, not cleared, so a list the caller passed in keeps its
            ' old contents.
            localPaperSizes = New List(Of String)
            Dim i As Integer = 0
            localPaperSizes.Clear()
            For Each s As String In PaperSizes
                ll.Add(s)
                localPaperSizes.Add(GetPapersizeLocale(s, ps))
                i = i + 1
            Next
            Return ll
        Catch
            ' A failure is passed on, so the caller shows its cause.
            Throw
        End Try

    End Function

    Public Function GetPapersizes(ByVal ps As PlotSettings, ByRef localPaperSizes As List(Of String)) As List(Of String)
        ' Only the device name of ps is used; its media and other settings do not affect the
        ' result.
        Return GetPapersizes(ps.PlotConfigurationName, localPaperSizes)
    End Function


    ''' <summary>
    ''' Sets rotation to 90 when the plot window and the paper have different shapes, otherwise to
    ''' 0. Example: a 400x200 window counts as landscape (w &gt;= h) while 210x297 paper is
    ''' portrait, so the result is 90. A square window counts as landscape.
    ''' </summary>
    Public Sub SetAutoOrientation(ByVal ps As PlotSettings)
        Dim psv As PlotSettingsValidator = PlotSettingsValidator.Current
        With ps.PlotWindowArea
            Dim h As Double = .MaxPoint.Y - .MinPoint.Y
            Dim w As Double = .MaxPoint.X - .MinPoint.X
            If (w >= h) <> (ps.PlotPaperSize.X > ps.PlotPaperSize.Y) Then
                psv.SetPlotRotation(ps, PlotRotation.Degrees090)
            Else
                psv.SetPlotRotation(ps, PlotRotation.Degrees000)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Portrait means paper X &lt; Y, inverted for 90 or 270 rotation. Example: 297x210 rotated 90
    ''' is first landscape, then flipped to portrait. Square paper at 0 reports landscape.
    ''' </summary>
    Public Function OriPortrait(ByVal PlotSettings As PlotSettings) As Boolean
        Dim p As Boolean = PlotSettings.PlotPaperSize.X < PlotSettings.PlotPaperSize.Y
        If PlotSettings.PlotRotation = PlotRotation.Degrees090 OrElse PlotSettings.PlotRotation = PlotRotation.Degrees270 Then
            p = Not p
        End If
        Return p
    End Function

    ''' <summary>
    ''' If both objects have the same ModelType, the result is a plain copy of sourcePs and
    ''' starterPs only supplies the type. Otherwise it starts from a copy of starterPs and moves the
    ''' source settings across through the validator. A device/media or style sheet failure throws a
    ''' message naming them. Other groups are copied on a best-effort basis and silently skipped on
    ''' failure, except PlotTransparency and the scale setters outside Try, whose failures
    ''' propagate.
    ''' </summary>
    Public Function ClonePlotsetting(ByVal sourcePs As PlotSettings, ByVal starterPs As PlotSettings, _
                                     Optional ByVal includePlotWhere As Boolean = False, Optional ByVal includePlotScales As Boolean = True) As PlotSettings
        '-- This function creates a new plot settings object based on settings copied frrom an existing plot settings object
        Using Commons1.NewTrans(Nothing)
            Dim destps As PlotSettings
            destps = New PlotSettings(starterPs.ModelType)
            If starterPs.ModelType = sourcePs.ModelType Then        'modeltype must be the same
                destps.CopyFrom(sourcePs)
                Return destps
            End If
            destps.CopyFrom(starterPs)
            Dim psv As PlotSettingsValidator = PlotSettingsValidator.Current

            ' The name is copied directly because the validator has no setter for it.
            destps.PlotSettingsName = sourcePs.PlotSettingsName
            Try
                ' Device and media are set in one call, so the media is validated against the new
                ' device.
                psv.SetPlotConfigurationName(destps, sourcePs.PlotConfigurationName, sourcePs.CanonicalMediaName)
            Catch
                Throw New Exception("Plotter " & sourcePs.PlotConfigurationName & " or Papersize " & sourcePs.CanonicalMediaName)
            End Try
            ' The PlotPlotStyles flag is copied before the sheet itself is set.
            destps.PlotPlotStyles = sourcePs.PlotPlotStyles
            Try
                psv.SetCurrentStyleSheet(destps, sourcePs.CurrentStyleSheet)
            Catch
                Throw New Exception("The destination plot settings does not support the stylesheet <" & sourcePs.CurrentStyleSheet)
            End Try

            ' By default the window area and plot type are not copied, so the result keeps those
            ' of starterPs.
            If includePlotWhere Then
                psv.SetPlotWindowArea(destps, sourcePs.PlotWindowArea)
                Try     'this may fail in MODEL space
                    psv.SetPlotType(destps, sourcePs.PlotType)
                Catch
                End Try
            End If

            If includePlotScales Then
                ' The branch reads the flag back from destps, so it follows what the validator
                ' actually stored.
                psv.SetUseStandardScale(destps, sourcePs.UseStandardScale)
                If destps.UseStandardScale Then
                    psv.SetStdScaleType(destps, sourcePs.StdScaleType)
                    ' ScaleToFit has no fixed ratio, so no StdScale is copied for it.
                    If sourcePs.StdScaleType <> StdScaleType.ScaleToFit Then
                        Try
                            psv.SetStdScale(destps, sourcePs.StdScale)
                        Catch
                        End Try
                    End If
                Else
                    psv.SetCustomPrintScale(destps, sourcePs.CustomPrintScale)
                End If
            End If
            ' These share one Try, so a failure in SetPlotCentered also skips the origin.
            Try
                psv.SetPlotCentered(destps, sourcePs.PlotCentered)
                psv.SetPlotOrigin(destps, sourcePs.PlotOrigin)
            Catch
            End Try
            ' Likewise, a failure setting the units also skips rotation and view name.
            Try
                psv.SetPlotPaperUnits(destps, sourcePs.PlotPaperUnits)
                psv.SetPlotRotation(destps, sourcePs.PlotRotation)
                psv.SetPlotViewName(destps, sourcePs.PlotViewName)
            Catch
            End Try
            Try
                destps.DrawViewportsFirst = sourcePs.DrawViewportsFirst
                destps.PlotViewportBorders = sourcePs.PlotViewportBorders
                destps.PlotHidden = sourcePs.PlotHidden
            Catch
            End Try
            destps.PlotTransparency = sourcePs.PlotTransparency
            Try
                destps.PrintLineweights = sourcePs.PrintLineweights
                destps.ScaleLineweights = sourcePs.ScaleLineweights
            Catch
            End Try
            Try
                destps.ShadePlot = sourcePs.ShadePlot
                destps.ShadePlotResLevel = sourcePs.ShadePlotResLevel
                destps.ShadePlotCustomDpi = sourcePs.ShadePlotCustomDpi
            Catch
            End Try

            Return destps
        End Using
    End Function
    ''' <summary>
    ''' Temporarily makes ps's device the current PlotConfigManager config to read its capabilities.
    ''' It restores the previous device name before each normal return. Returns True when the device
    ''' must plot to file or its port contains "FILE:", matched as written. Any exception returns
    ''' False.
    ''' </summary>
    Public Function IsPlotToFile(ByVal ps As PlotSettings) As Boolean
        Try
            Dim actdev As String = PlotConfigManager.CurrentConfig.DeviceName

            PlotConfigManager.SetCurrentConfig(ps.PlotConfigurationName)
            If PlotConfigManager.CurrentConfig.PlotToFileCapability = PlotToFileCapability.MustPlotToFile Then
                PlotConfigManager.SetCurrentConfig(actdev)
                Return True
            End If
            If PlotConfigManager.CurrentConfig.PortName.Contains("FILE:") Then
                PlotConfigManager.SetCurrentConfig(actdev)
                Return True
            End If
            PlotConfigManager.SetCurrentConfig(actdev)
            Return False
        Catch
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Like the single-argument overload, but decides from the validated config of a full PlotInfo,
    ''' which is returned through pi and must be disposed by the caller. The port "FILE:" test and a
    ''' "PDF" device name are both matched in upper case. The transaction is created and disposed
    ''' here only when cTran is Nothing, on every exit including a rethrown validation error.
    ''' </summary>
    Public Function IsPlotToFile(ByVal ps As PlotSettings, ByRef pi As PlotInfo, Optional ByVal cTran As Transaction = Nothing, Optional ByVal PlotResultsColl As List(Of String) = Nothing) As Boolean
        Dim tran As Transaction
        If cTran Is Nothing Then
            tran = Commons1.NewTrans(Nothing)
        Else
            tran = cTran
        End If
        ' The current layout counts as model space when its name is exactly "Model"; mismatching
        ' settings are first cloned into that space.
        Dim mops As Boolean = LayoutManager.Current.CurrentLayout = "Model"
        If mops <> ps.ModelType Then
            Dim mpl As PlotSettings = NewPlotSettings(mops, Nothing, ps.PlotConfigurationName)
            ps = ClonePlotsetting(ps, mpl)
        End If
        Dim p_info As PlotInfo
        Try
            p_info = CollectPlotInfo(ps, tran, Nothing, PlotResultsColl)
        Catch
            If cTran Is Nothing Then tran.Dispose()
            Throw
        End Try
        Dim pc As PlotConfig = p_info.ValidatedConfig
        pi = p_info
        If pc.PlotToFileCapability = PlotToFileCapability.MustPlotToFile Then
            If cTran Is Nothing Then tran.Dispose()
            Return True
        End If

        ' "??" keeps the later ToUpper calls working when reading the property throws.
        Dim sDriverName As String = "??"
        Dim sPortName As String = "??"
        Try
            sPortName = pc.PortName
        Catch
        End Try
        Try
            sDriverName = pc.DeviceName
        Catch
        End Try

        ' A port name of Nothing also skips the PDF test, so the result is then False.
        If sPortName IsNot Nothing Then
            If sPortName.ToUpper.Contains("FILE:") OrElse sDriverName.ToUpper.Contains("PDF") Then
                If cTran Is Nothing Then tran.Dispose()
                Return True
            End If
        End If
        If cTran Is Nothing Then tran.Dispose()
        Return False

    End Function
    ''' <summary>
    ''' Polls every 100 ms while the plot factory is busy and gives up after 30000 polls, about 50
    ''' minutes, returning False. The calling thread is blocked meanwhile. It returns True at once
    ''' when nothing is plotting.
    ''' </summary>
    Private Function WaitForFreePlotter() As Boolean
        Dim l As Long
        l = 0
        If PlotFactory.ProcessPlotState <> ProcessPlotState.NotPlotting Then
            Commons1.ThisEditor.WriteMessage(vbCrLf & "Waiting for free plotter...")
            While PlotFactory.ProcessPlotState <> ProcessPlotState.NotPlotting
                System.Threading.Thread.Sleep(100)
                l = l + 1
                If l > 30000 Then Return False
            End While
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns True when the path cannot be opened for writing. An existing file is opened in
    ''' Append mode, so its content is untouched. A missing file is created and left behind empty
    ''' when this succeeds. An invalid path lands in the Catch and also gives True.
    ''' </summary>
    Public Function FileIsNotForWrite(ByVal filepath As String) As Boolean
        Dim b As Boolean

        If System.IO.File.Exists(filepath) Then
            Try
                Dim fs As IO.FileStream = New IO.FileStream(filepath, IO.FileMode.Append, IO.FileAccess.Write)
                fs.Close()
                fs.Dispose()
                b = False
            Catch
                b = True
            End Try
        Else
            Try
                Dim fs As IO.FileStream = New IO.FileStream(filepath, IO.FileMode.Create)
                fs.Close()
                fs.Dispose()
                b = False
            Catch
                b = True
            End Try
        End If
        Return b
    End Function
    ''' <summary>
    ''' Plots the current layout once and logs each step to PlotResultsColl, creating a list when
    ''' none is given. For file output, outputfilePath gains an extension and copies is forced to 1.
    ''' For device output the path is set to Nothing. The transaction is passed to IsPlotToFile and
    ''' is never disposed here. True is returned only after "plotOK" is logged, and every exit
    ''' disposes the PlotInfo.
    ''' </summary>
    Public Function RunPlot(ByVal ps As PlotSettings, ByRef outputfilePath As String, ByVal tran As Transaction, _
                            Optional ByVal PlotResultsColl As List(Of String) = Nothing, Optional ByVal hidden As Boolean = False, Optional ByVal copies As Integer = 1) As Boolean

        Dim mops As Boolean = LayoutManager.Current.CurrentLayout = "Model"

        ' This clone runs before the activation check, so it also calls NewPlotSettings while
        ' inactive.
        If mops <> ps.ModelType Then
            Dim mpl As PlotSettings = NewPlotSettings(mops, Nothing, ps.PlotConfigurationName)
            ps = ClonePlotsetting(ps, mpl)
        End If

        If Not _isActive Then Return False
        If PlotResultsColl Is Nothing Then PlotResultsColl = New List(Of String)
        ' May replace ps's media with the nearest one the device offers; the returned flag is
        ' ignored.
        PreCheckSettings(ps)
        Dim bmediaFound As Boolean
        Dim p_info As PlotInfo
        ' Despite its name, bmediaFound holds the plot-to-file result, and p_info receives the
        ' validated PlotInfo.
        bmediaFound = IsPlotToFile(ps, p_info, tran)
        PlotResultsColl.Add("Plotter=" & p_info.ValidatedSettings.PlotConfigurationName.ToString)
        PlotResultsColl.Add("Papersize=" & GetPapersizeLocale(p_info.ValidatedSettings.CanonicalMediaName, ps))
        PlotResultsColl.Add("Papersize (real)=" & ps.PlotPaperSize.ToString)
        PlotResultsColl.Add("StyleTable=" & p_info.ValidatedSettings.CurrentStyleSheet.ToString)

        If bmediaFound Then
            copies = 1
            ' The directory is checked on the path as given, before AdjustOutputFilePath appends
            ' the extension.
            Dim outputdir As String = IO.Path.GetDirectoryName(outputfilePath)
            If Not IO.Directory.Exists(outputdir) Then
                PlotResultsColl.Add("### Ziel- oder Backgroundplotterordner existiert nicht: " & outputdir)
                p_info.Dispose()
                Return False
            End If
            AdjustOutputFilePath(ps, outputfilePath, p_info)
            PlotResultsColl.Add("out=" & outputfilePath)
            ' When this check succeeds on a missing file it creates it empty; the length test
            ' after plotting relies on that file existing.
            If FileIsNotForWrite(outputfilePath) Then
                PlotResultsColl.Add("Die Datei kann nicht geschrieben werden.")
                p_info.Dispose()
                Return False
            End If

        Else
            outputfilePath = Nothing
        End If
        If Not WaitForFreePlotter() Then
            PlotResultsColl.Add("### Plotter is blocked. No further action.")
            PlotResultsColl.Add("(even after extended waitloop)")
            p_info.Dispose()
            Return False
        End If
        ' The state is checked again after waiting; if another plot started in between, control
        ' falls through to the "busy" exit below.
        If PlotFactory.ProcessPlotState = ProcessPlotState.NotPlotting Then
            Using plotEng As PlotEngine = PlotFactory.CreatePublishEngine
                If hidden Then
                    ' The hidden path shows no progress dialog. An error while generating graphics is
                    ' recorded, the page and document are still ended, and the plot fails, as on the
                    ' path with the dialog.
                    plotEng.BeginPlot(Nothing, Nothing)
                    ' The plot-to-file flag and outputfilePath tell the engine whether to write a
                    ' file, and which one.
                    plotEng.BeginDocument(p_info, HostApplicationServices.WorkingDatabase.Filename, Nothing, copies, bmediaFound, outputfilePath)
                    Dim pageInfo As New PlotPageInfo
                    ' True marks this page as the last sheet, since each document here holds
                    ' exactly one page.
                    plotEng.BeginPage(pageInfo, p_info, True, Nothing)
                    Dim docAbort As Boolean = False
                    Try
                        plotEng.BeginGenerateGraphics(Nothing)
                        plotEng.EndGenerateGraphics(Nothing)
                    Catch ex As Exception
                        PlotResultsColl.Add("### An error has occured while ploting: " & ex.Message & " (see also 'LogFile.txt')")
                        docAbort = True
                    End Try
                    Try
                        plotEng.EndPage(Nothing)
                        plotEng.EndDocument(Nothing)
                    Catch
                    End Try
                    plotEng.EndPlot(Nothing)
                    If docAbort Then p_info.Dispose() : Return False
                Else
                    ' The arguments mean not a preview, one sheet, and show the cancel-sheet
                    ' button. The message strings are set before OnBeginPlot shows the dialog.
                    Dim ppd As New PlotProgressDialog(False, 1, True)
                    Using ppd
                        ppd.PlotMsgString(PlotMessageIndex.DialogTitle) = "PlotService Progress Dialog"
                        ppd.PlotMsgString(PlotMessageIndex.CancelJobButtonMessage) = "Ausgabeauftrag abbrechen"
                        ppd.PlotMsgString(PlotMessageIndex.CancelSheetButtonMessage) = "Ausgabe Blatt abbrechen"
                        ppd.PlotMsgString(PlotMessageIndex.SheetSetProgressCaption) = "Sheet-Satz: Fortschritt"
                        ppd.PlotMsgString(PlotMessageIndex.SheetProgressCaption) = "Blatt: Fortschritt"
                        ppd.LowerPlotProgressRange = 0
                        ppd.UpperPlotProgressRange = 100
                        ppd.PlotProgressPos = 0
                        ppd.OnBeginPlot()
                        ppd.IsVisible = True
                        plotEng.BeginPlot(ppd, Nothing)
                        plotEng.BeginDocument(p_info, HostApplicationServices.WorkingDatabase.Filename, Nothing, copies, bmediaFound, outputfilePath)
                        ppd.OnBeginSheet()
                        ppd.LowerSheetProgressRange = 0
                        ppd.UpperSheetProgressRange = 100
                        ppd.SheetProgressPos = 0
                        Dim pageInfo As New PlotPageInfo
                        plotEng.BeginPage(pageInfo, p_info, True, Nothing)
                        Dim docAbort As Boolean = False
                        Try
                            plotEng.BeginGenerateGraphics(Nothing)
                            plotEng.EndGenerateGraphics(Nothing)
                        Catch ex As Exception
                            PlotResultsColl.Add("### An error has occured while ploting: " & ex.Message & " (see also 'LogFile.txt')")
                            docAbort = True
                        Finally
                            Try
                                plotEng.EndPage(Nothing)
                            Catch
                            End Try
                            Try
                                plotEng.EndDocument(Nothing)
                            Catch
                            End Try
                            Try
                                plotEng.EndPlot(Nothing)
                            Catch
                            End Try

                            ppd.SheetProgressPos = 100
                            ppd.OnEndSheet()
                            ppd.PlotProgressPos = 100
                            ppd.OnEndPlot()
                        End Try
                        If docAbort Then p_info.Dispose() : Return False
                    End Using
                End If
            End Using

            ' A zero-length output file means the engine wrote nothing into the file created
            ' earlier, so the plot counts as failed.
            If bmediaFound Then
                Dim pof As New IO.FileInfo(outputfilePath)
                If pof.Length = 0 Then
                    PlotResultsColl.Add("File is empty. Looks stupid.")
                    p_info.Dispose()
                    Return False
                End If
            End If
            PlotResultsColl.Add("plotOK")
            p_info.Dispose()
            Return True
        End If
        ' Reached only when the engine became busy between the wait and the state check.
        PlotResultsColl.Add("### Plotter ist belegt.")
        p_info.Dispose()
        Return False
    End Function
    ''' <summary>
    ''' Snaps ps's media to the closest one the device offers, using FindSimilarPapersizes. Returns
    ''' False and leaves ps unchanged when no media is close enough.
    ''' </summary>
    Private Function PreCheckSettings(ByVal ps As PlotSettings) As Boolean
        Dim ss As String
        Dim psv As PlotSettingsValidator = PlotSettingsValidator.Current
        ss = FindSimilarPapersizes(ps, ps.PlotConfigurationName)
        If ss Is Nothing OrElse ss = "??" Then Return False
        If ss <> ps.CanonicalMediaName Then
            psv.SetCanonicalMediaName(ps, ss)
        End If
        Return True

    End Function
    ''' <summary>
    ''' Builds and validates a PlotInfo with ps as override settings. Model settings always target
    ''' the Model layout. Paper settings target the named layout, or the first non-Model layout in
    ''' dictionary order when the name is Model. The layout name must exist in the dictionary, or
    ''' the lookup throws. If validation changes the style sheet, the message is logged and thrown.
    ''' </summary>
    Private Function CollectPlotInfo(ByVal ps As PlotSettings, ByVal tran As Transaction, ByVal layoutname As String, Optional ByVal plotResultsColl As List(Of String) = Nothing) As PlotInfo
        Dim pi As New PlotInfo
        If layoutname Is Nothing Then layoutname = LayoutManager.Current.CurrentLayout        'get the actual LayoutName to plot

        'we will set pi.Layout but it doesn't matter if page setup is not attached to the layout tab we want to print
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Dim lay_all As DBDictionary
        Dim objid As ObjectId
        lay_all = tran.GetObject(db.LayoutDictionaryId, OpenMode.ForRead)
        objid = lay_all(layoutname)

        If ps.ModelType Then
            pi.Layout = lay_all("Model")
        Else
            If objid = lay_all("Model") Then
                For Each d As DBDictionaryEntry In lay_all
                    If d.Value <> objid Then
                        pi.Layout = d.Value
                        Exit For
                    End If
                Next
            Else
                pi.Layout = objid
            End If
        End If
        'the following code will invoke PlotFactory to query available
        'paper sizes for the specified printer and match it with the
        'Canonical Media Name
        Dim PLInfoValidator As New PlotInfoValidator
        ' With matching enabled, the validator may substitute close media when the exact one is
        ' not available.
        PLInfoValidator.MediaMatchingPolicy = MatchingPolicy.MatchEnabled
        'Assign plot config. info., layout name & page settings to the plotinfo object
        pi.OverrideSettings = ps        'assign plot settings from exist page setup to the plotinfo object
        'Validate the plot info
        PLInfoValidator.Validate(pi)
        ' A differing validated style sheet means the device would plot with other pen settings,
        ' so the plot is refused.
        If pi.ValidatedSettings.CurrentStyleSheet <> ps.CurrentStyleSheet Then
            Dim e As New Exception("### The stylesheet is not accepted by the plotter: " & ps.CurrentStyleSheet)
            If plotResultsColl IsNot Nothing Then plotResultsColl.Add(e.Message)
            Throw e
        End If
        Return pi
    End Function
    ''' <summary>
    ''' Appends an extension chosen from the device name and driver name, joined and upper-cased,
    ''' with tests in the order PDF, "FILE:", TIFF; the first match wins. Example: device
    ''' "A_PDF.pc3" turns "sheet1" into "sheet1.PDF". With no match the path is left unchanged. An
    ''' existing extension is kept, and the new one is added after it.
    ''' </summary>
    Private Sub AdjustOutputFilePath(ByVal ps As PlotSettings, ByRef outputfilePath As String, Optional ByVal pi As PlotInfo = Nothing)
        ' The driver name comes from the validated config of the plot info.
        Dim newp As String = ps.PlotConfigurationName & "_" & pi.ValidatedConfig.DriverName
        newp = newp.ToUpper

        If newp.Contains("PDF") Then
            outputfilePath = outputfilePath & ".PDF"
        ElseIf newp.Contains("FILE:") Then
            outputfilePath = outputfilePath & ".PLT"
        ElseIf newp.Contains("TIFF") Then
            outputfilePath = outputfilePath & ".TIF"
        End If
    End Sub
    ''' <summary>
    ''' Uses PdfSharp to copy every page of each input, in the given order, into a new document
    ''' saved to outputpdf. An input that cannot be opened or read is skipped silently.
    ''' </summary>
    Private Sub MergePdfs(ByVal Pdfs As String(), ByVal outputpdf As String)
        Dim outputDocument As PdfSharp.Pdf.PdfDocument = New PdfSharp.Pdf.PdfDocument()
        Using outputDocument
            For Each p As String In Pdfs
                Try
                    ' Open the document to import pages from it.
                    Dim inputDocument As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(p, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
                    Using inputDocument
                        ' Iterate pages
                        Dim count As Integer = inputDocument.PageCount
                        For idx As Integer = 0 To count - 1
                            ' Get the page from the external document...
                            Dim page As PdfSharp.Pdf.PdfPage = inputDocument.Pages(idx)
                            ' ...and add it to the output document.
                            outputDocument.AddPage(page)
                        Next
                    End Using
                Catch
                End Try

            Next
            ' Save the document...
            outputDocument.Save(outputpdf)
        End Using
    End Sub
    ''' <summary>
    ''' Changes ps in place to an optional alternative device, style sheet and locale paper name.
    ''' The original paper units are restored afterwards. If the paper's long side flips, the
    ''' rotation is turned a quarter turn to keep the drawing's orientation. Any error is rethrown
    ''' with an "applying Alternatives" prefix.
    ''' </summary>
    Public Sub ApplyAlts(ByVal ps As PlotSettings, Optional ByVal AltPlotterName As String = Nothing, Optional ByVal AltPapersize As String = Nothing, Optional ByVal AltCtb As String = Nothing)
        Dim psv As PlotSettingsValidator = PlotSettingsValidator.Current
        Dim pln As String = ps.PlotConfigurationName
        Dim pms As String = ps.CanonicalMediaName
        Dim ppu As PlotPaperUnit = ps.PlotPaperUnits
        Dim pps As Point2d = ps.PlotPaperSize
        Try
            ' A failure to upgrade the open mode is ignored, and the later setters proceed
            ' regardless.
            If Not ps.IsWriteEnabled Then ps.UpgradeOpen()
        Catch
        End Try
        Try
            If Not String.IsNullOrEmpty(AltPlotterName) Then
                pln = AltPlotterName
                If String.IsNullOrEmpty(AltPapersize) Then      'kein Papersetting angegeben-> dann wahrscheinlichkeitsrechnung anwenden
                    ' The nearest media is found from ps's current paper size before the device
                    ' changes, then set together with the device. It can be Nothing when no media
                    ' is close enough.
                    pms = FindSimilarPapersizes(ps, pln)
                    psv.SetPlotConfigurationName(ps, pln, pms)
                Else
                    psv.SetPlotConfigurationName(ps, pln, Nothing)
                    pms = ps.CanonicalMediaName
                End If
            End If

            psv.GetPlotStyleSheetList.Contains(ps.CurrentStyleSheet)
            If Not String.IsNullOrEmpty(AltCtb) Then
                Try
                    psv.SetCurrentStyleSheet(ps, AltCtb)
                Catch
                    Throw
                End Try
            End If


            If Not String.IsNullOrEmpty(AltPapersize) Then
                pms = AltPapersize
                ' AltPapersize is a locale name. It is translated to a canonical name, and an
                ' unknown name yields "??", which the validator then rejects.
                pms = GetPapersizeMediaName(pms, ps)
                psv.SetCanonicalMediaName(ps, pms)
            End If

            Try
                psv.SetPlotPaperUnits(ps, ppu)
            Catch
            End Try
            ' The test compares the new paper's landscape flag with the one captured before any
            ' change.
            If (ps.PlotPaperSize.X > ps.PlotPaperSize.Y) <> (pps.X > pps.Y) Then
                If ps.PlotRotation = PlotRotation.Degrees000 OrElse ps.PlotRotation = PlotRotation.Degrees180 Then
                    ' PlotRotation steps by quarter turns, so +1 turns 0 into 90 and 180 into 270,
                    ' and -1 turns 90 into 0 and 270 into 180. Example: 210x297 at 0 changed to
                    ' 297x210 media becomes 90.
                    psv.SetPlotRotation(ps, ps.PlotRotation + 1)
                Else
                    psv.SetPlotRotation(ps, ps.PlotRotation - 1)
                End If
            End If
        Catch ex As Exception
            Throw New Exception("Error while applying Alternatives: " & ex.Message)
        End Try
    End Sub

End Module
