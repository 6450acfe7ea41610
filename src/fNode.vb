Imports ADODB
Imports System.Drawing.Printing
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports EXCEL = Microsoft.Office.Interop.Excel
Imports System.Reflection
Imports System.Collections.ObjectModel
Imports System.Diagnostics
Imports System.Diagnostics.Process
Imports System.IO
Imports System.ComponentModel
Imports System.Data.SqlClient

''' <summary>
''' A minimized form that runs a data engine on a one-second timer. Each tick loads Excel files from
''' a folder into SQL staging tables and links the staged rows to sites, assets, tags and alert
''' types. It then writes scans and alerts, archives the batch, and starts a separate runtime
''' program when new rows arrived.
''' </summary>
Public Class fNode

    ''' <summary>
    ''' Set by the mouse-down handler below and cleared by the mouse-up handler; the move handler
    ''' only tests it.
    ''' </summary>
    Dim drag As Boolean
    Dim mousex As Integer
    Dim mousey As Integer
    ''' <summary>
    ''' Drives the whole engine. It is declared WithEvents so tCycle_Tick can handle its Tick event,
    ''' and Load sets it to fire once a second.
    ''' </summary>
    Private WithEvents tCycle As New Timer
    ''' <summary>
    ''' Excel automation objects held at form level so ReadCell can read whichever sheet the import
    ''' loops are on. xlsWorkSheet is used directly as the For Each variable in those loops.
    ''' </summary>
    Dim xlsApp As EXCEL.Application
    Dim xlsWorkBook As EXCEL.Workbook
    Dim xlsWorkSheet As EXCEL.Worksheet

    ''' <summary>
    ''' Starts the engine: the form goes to the taskbar minimized and the one-second cycle timer is
    ''' switched on. Any error here is ignored.
    ''' </summary>
    Private Sub fNode_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try
            Me.Text = "ActiveTrack|Data engine"
            Me.WindowState = FormWindowState.Minimized
            tCycle.Interval = 1000
            tCycle.Enabled = True
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' One engine cycle. When ConnectServer returns True, new spreadsheets are loaded into the
    ''' staging tables and the staged rows are then prepared and moved out. When it returns False
    ''' nothing else runs, and the next tick tries again.
    ''' </summary>
    Private Sub tCycle_Tick(sender As Object, e As EventArgs) Handles tCycle.Tick

        ' The timer is stopped for the length of the cycle and restarted at the end, so the
        ' one-second interval counts from when a cycle finishes rather than from when it began.
        tCycle.Enabled = False

        Try

            If ConnectServer() Then

                ' Order matters: files are bulk-copied into Staging and StagingExtended first, so
                ' PrepData handles them in the same cycle.
                ProcessFiles()
                PrepData()

            End If

        Catch ex As Exception
            ' Any exception that reaches here ends the cycle early and is shown at the top of the
            ' feedback list. This includes exceptions from the steps in PrepData that have no Try
            ' of their own.
            Feedback(ex.Message)
        End Try

        ' Re-enabled even after an error, because the Catch above does not rethrow. PrepData may
        ' instead end the application before this line when it starts the runtime program.
        tCycle.Enabled = True

    End Sub

    ''' <summary>
    ''' Moves the rows loaded this cycle through Staging. It merges the extended layout in, drops
    ''' unusable rows, links rows to sites, assets, tags and alert types, writes Scans and Alerts,
    ''' archives the batch and empties Staging. When the batch held rows, it then starts the
    ''' separate runtime and ends this program.
    ''' </summary>
    Private Sub PrepData()

        'THIS ISN'T TECHNICALLY PROCESSING; MORE PREP DATA FOR PROCESSING

        Debug.Print(Format(Now, "HH:mm:ss") & Chr(9) & "Data prep started")

        ' Set only when Staging still has rows after the cleanup deletes below; it decides at the
        ' end whether the runtime program is started.
        Dim bNewData As Boolean = False

        '*****************MAJOR BLOCK OF STAGING ARCHIVE***********

        ExecuteCommand("Insert Into Staging([Occurrence date]
          ,[Entry date]
          ,[Name]
          ,[Role]
          ,[Company name]
          ,[Company id]
          ,[Site name]
          ,[Site id]
          ,[Device name]
          ,[Device serial number]
          ,[Device id]
          ,[Patrol name]
          ,[Patrol id]
          ,[Patrol tag name]
          ,[Event alarm tag physical id]
          ,[Tag system id]
          ,[Patrol start]
          ,[Patrol id1]
          ,[GPS data date time]
          ,[GPS data longitude]
          ,[GPS data latitude]
          ,[GPS horizontal accuracy]
          ,[GPS vertical accuracy]
          ,[GPS data height]
          ,[GPS data speed]
          ,[GPS data heading]
          ,[Category name]
          ,[Event alarm priority]
          ,[Event alarm assigned]) SELECT [Occurrence date]
          ,[Entry date]
          ,[Name]
          ,[Role]
          ,[Company name]
          ,[Company id]
          ,[Site name]
          ,[Site id]
          ,[Device name]
          ,[Device serial number]
          ,[Device id]
          ,[Patrol name]
          ,[Patrol id]
          ,[Patrol tag name]
          ,[Event alarm tag physical id]
          ,[Tag system id]
          ,[Patrol start]
          ,[Patrol id1]
          ,[GPS data date time]
          ,[GPS data longitude]
          ,[GPS data latitude]
          ,[GPS horizontal accuracy]
          ,[GPS vertical accuracy]
          ,[GPS data height]
          ,[GPS data speed]
          ,[GPS data heading]
          ,[Category name]
          ,[Event alarm priority]
          ,[Event alarm assigned]
      FROM [dbo].[StagingExtended]")
        ' StagingExtended holds sheets headed "Id" from ProcessFiles; its rows were just copied
        ' into Staging by shared column names. It is emptied straight away so the next cycle does
        ' not copy the same rows again.
        ExecuteCommand("Truncate Table StagingExtended")
        ' Test rows and rows with no site id are removed before counting, so a batch made up only
        ' of such rows counts as no new data.
        ExecuteCommand("Delete FROM Staging WHERE Name = 'TEST'")
        ExecuteCommand("Delete FROM Staging WHERE [Site id] IS NULL")
        ' Underscores in names become spaces, e.g. "A_B" becomes "A B". This runs before the
        ' alert-type lookup below, so EventTypes is searched with the spaced form.
        ExecuteCommand("Update Staging SET Name = REPLACE(Name, '_', ' ')")

        Try

            ' The count is taken after the cleanup. If the query fails, the empty Catch leaves
            ' bNewData False and LastBatch untouched.
            Dim RecordCount As Integer = RetrieveData("Select COUNT(*) As Counter FROM Staging", "Counter", False, False)

            If RecordCount > 0 Then

                bNewData = True

                'Register the execution of the logic
                ExecuteCommand("Update Timing SET LastBatch = GETDATE()")

            End If

        Catch ex As Exception

        End Try

        'Test to find unknown sites and add them
        Try

            ' Site ids in Staging that Sites does not hold yet, paired with their site names;
            ' blank and null ids are excluded.
            Dim rSites As ADODB.Recordset = RecordsetCreator("select distinct [Site name], [site id] from staging where [site id] is not null AND [site id] <> '' AND [Site id] NOT IN (Select [Site id] FROM Sites)")

            If rSites.EOF = False Then

                Do Until rSites.EOF

                    Dim Site As String = rSites.Fields("Site name").Value
                    ' Converted to Double here and later concatenated unquoted into the Update
                    ' text.
                    Dim SiteID As Double = rSites.Fields("Site id").Value

                    'Does this site already exist?
                    Dim IDSite As Double = RetrieveValue("Sites", "Site", "IDSite", Site)

                    ' Only a site already stored under the same name receives the new id. A name
                    ' whose lookup gives 0 is left alone, so this loop never creates sites.
                    If IDSite > 0 Then

                        'Update it
                        ExecuteCommand("Update Sites SET [Site id] = " & SiteID & " WHERE IDSite = " & IDSite)

                    End If

                    rSites.MoveNext()

                Loop
            End If
            rSites.Close()
        Catch ex As Exception
            Feedback(ex.Message)
        End Try

        'Token code to accomodate devices arriving via procoess mode
        Try

            ' Copies device ids from StagingAssets onto Assets rows with the same serial, so the
            ' Staging-to-Assets join on [Device id] below can find them. Each of these steps has
            ' its own Try, so one failing does not stop the rest.
            ExecuteCommand("UPDATE Assets SET [Device id] = StagingAssets.DeviceID FROM StagingAssets INNER JOIN Assets ON StagingAssets.Serial = Assets.Serial")

        Catch ex As Exception
            Feedback(ex.Message)
        End Try

        Try
            ' Likewise copies [Tag system id] from StagingTags onto the SiteTags rows with the
            ' same ID, feeding the tag join further down.
            ExecuteCommand("UPDATE SiteTags SET [Tag system id] = StagingTags.[Tag system id] FROM StagingTags INNER JOIN SiteTags ON StagingTags.ID = SiteTags.ID")
        Catch ex As Exception
            Feedback(ex.Message)
        End Try

        Try
            ' Stamps each staging row with the asset whose [Device id] matches. Rows with blank or
            ' null device ids, or with no matching asset, keep the IDAsset they already had.
            ExecuteCommand("UPDATE Staging SET IDAsset = Assets.IDAsset FROM Staging INNER JOIN Assets ON Staging.[Device id] = Assets.[Device id] WHERE (Staging.[Device id] IS NOT NULL) AND (Staging.[Device id] <> '')")
        Catch ex As Exception
            Feedback(ex.Message)
        End Try

        Try
            ' The same for tags, matched on [Tag system id]. Only rows left with IDTag above 0 can
            ' become Scans rows below.
            ExecuteCommand("UPDATE Staging SET IDTag = SiteTags.IDTag FROM Staging INNER JOIN SiteTags ON Staging.[Tag system id] = SiteTags.[Tag system id] WHERE (Staging.[Tag system id] IS NOT NULL) AND (Staging.[Tag system id] <> '')")
        Catch ex As Exception
            Feedback(ex.Message)
        End Try

        Try

            ' Distinct alarm names still lacking an alert type (IDAlertType 0) among rows flagged
            ' Processing = 1 and not yet Processed.
            Dim rAlarms As ADODB.Recordset = RecordsetCreator("Select DISTINCT Name FROM Staging WHERE Name <> '' AND Role = 'ALARM' AND IDAlertType = 0 AND Processing = 1 AND Processed = 0")

            If rAlarms.EOF = False Then

                Do Until rAlarms.EOF

                    Dim EventType As String = rAlarms.Fields("Name").Value

                    ' Two-step lookup: the event name maps to a base type in EventTypes, and that
                    ' base type maps to an alert type id in AlertType.
                    Dim BaseType As String = RetrieveValue("EventTypes", "EventType", "BaseType", EventType)
                    Dim IDAlertType As Double = RetrieveValue("AlertType", "AlertType", "IDAlertType", BaseType)
                    ' A failed lookup is stored as -1, not left at 0. The rows then drop out of
                    ' the IDAlertType = 0 search and are excluded by the IDAlertType > 0 filter on
                    ' the Alerts insert. Example: an unknown name gives 0, is written as -1, and
                    ' produces no alert.
                    If IDAlertType = 0 Then IDAlertType = -1
                    ' Matches on name alone, so every row with this name and IDAlertType 0 gets
                    ' the id, whatever its Role. The name goes through CleanString before being
                    ' quoted into the SQL text.
                    ExecuteCommand("Update Staging SET IDAlertType = " & IDAlertType & " WHERE name = '" & CleanString(EventType, False, False, False) & "' AND IDAlertType = 0")

                    rAlarms.MoveNext()

                Loop

            End If

            rAlarms.Close()

        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try

        'Register read's as scans
        ExecuteCommand("Insert Into Scans (IDAsset, IDTag, TagNumber, Scanned) SELECT IDAsset, IDTag, [Event alarm tag physical id] AS TagNumber, [Occurrence date] As Scanned FROM Staging WHERE IDTag > 0 AND (Name = 'READ')")

        'Register NOCHIPREAD as alert
        ExecuteCommand("Insert Into Alerts (Started, IDAsset, IDAlertType) SELECT [Entry date] As Started, IDAsset, IDAlertType FROM Staging WHERE IDAsset > 0 AND IDAlertType > 0")

        ' Rows are flagged before the copy, so StagingArchive keeps the flag. The archive receives
        ' every row, matched or not, and SELECT * relies on StagingArchive having Staging's column
        ' order. Staging is then emptied for the next cycle.
        ExecuteCommand("Update Staging SET Processed = 1 WHERE Processing = 1 AND Processed = 0")
        ExecuteCommand("Insert Into StagingArchive SELECT * FROM Staging")
        ExecuteCommand("Truncate Table Staging")

        ' Stamped on every cycle that gets this far, even with an empty batch, unlike LastBatch,
        ' which is stamped only when rows remained.
        ExecuteCommand("Update Timing SET LastData = GETDATE()")

        'All done
        Debug.Print(Format(Now, "HH:mm:ss") & Chr(9) & "Data prep ended")

        'Do we need to start processing data?
        If bNewData Then

            Try

                ' Starts the external runtime program, and the End after it stops this application
                ' at once, so the rest of the tick never runs and the timer is not restarted. If
                ' Start throws, the message goes to the feedback list and the engine carries on.
                Process.Start("C:\ActiveTrack\Runtimes\ActiveLogic.exe")
                End

            Catch ex As Exception
                Feedback(ex.Message)

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Resolves assets, alert types and tags for unprocessed staging rows, creating assets, tags,
    ''' routes and schedules where needed. It then writes Scans and Alerts and empties Staging
    ''' without an archive copy. The batch is claimed first by setting Processing = 1, and most
    ''' lookups below filter on that flag.
    ''' </summary>
    Private Sub ProcessData()

        Debug.Print(Format(Now, "HH: mm:ss") & Chr(9) & "Data cycle started")

        Try

            ExecuteCommand("Update Staging SET Processing = 1 WHERE Processed = 0")

            Try                             'Find unknown assets by serial number

                Dim rAssets As ADODB.Recordset = RecordsetCreator("Select DISTINCT [Device serial number] FROM Staging WHERE [Device serial number] <> '' AND IDAsset = 0 AND Processing = 1 AND Processed = 0")

                If rAssets.EOF = False Then

                    Do Until rAssets.EOF

                        Dim DeviceSerialNumber As String = rAssets.Fields("Device serial number").Value
                        ' The asset key is the serial with an "at-" prefix, e.g. serial 12345 is
                        ' looked up as ID "at-12345" in Assets.
                        Dim DeviceID As String = "at-" & DeviceSerialNumber

                        'Does this device already exist?
                        Dim IDAsset As Double = RetrieveValue("Assets", "ID", "IDAsset", DeviceID)
                        ' A miss is stored as -1. Those rows then skip the site lookup below,
                        ' which wants IDAsset = 0, and reach the add-assets step, which takes both
                        ' 0 and -1.
                        If IDAsset = 0 Then IDAsset = -1
                        ExecuteCommand("Update Staging SET IDAsset = " & IDAsset & " WHERE [Device serial number] = '" & CleanString(DeviceSerialNumber, False, False, False) & "' AND IDAsset = 0")

                        rAssets.MoveNext()

                    Loop
                End If
                rAssets.Close()
            Catch ex As Exception
                Debug.Print(ex.Message)
            End Try

            Try                             'Find unknown assets by site

                Dim rAssets As ADODB.Recordset = RecordsetCreator("Select DISTINCT [Site name] FROM Staging WHERE [Site name] <> '' AND IDAsset = 0 AND Processing = 1 AND Processed = 0")

                If rAssets.EOF = False Then

                    Do Until rAssets.EOF

                        Dim SiteName As String = rAssets.Fields("Site name").Value

                        'Does this site already exist?
                        Dim IDAsset As Double = RetrieveData("SELECT Sites.Site, Assets.IDAsset FROM Assets INNER JOIN Sites ON Assets.IDSite = Sites.IDSite WHERE (Sites.Site = '" & CleanString(SiteName, False, False, False) & "')", "IDAsset", False, False)
                        If IDAsset = 0 Then IDAsset = -1
                        ExecuteCommand("Update Staging SET IDAsset = " & IDAsset & " WHERE [Site name] = '" & CleanString(SiteName, False, False, False) & "' AND IDAsset = 0")

                        rAssets.MoveNext()

                    Loop
                End If
                rAssets.Close()
            Catch ex As Exception
                Debug.Print(ex.Message)
            End Try

            Try                             'Add any new assets

                ' Unlike the steps around it, this query does not filter on Processing or
                ' Processed. It takes any row still at 0 or -1 that carries both a site name and a
                ' serial.
                Dim rAssets As ADODB.Recordset = RecordsetCreator("Select DISTINCT [Company name], [Site name], [Device name], [Device serial number] FROM Staging WHERE [Site name] <> '' AND (IDAsset = 0 OR IDAsset = -1) AND [Device serial number] IS NOT NULL AND [Device serial number] <> ''")

                If rAssets.EOF = False Then

                    Do Until rAssets.EOF

                        Dim CompanyName As String = rAssets.Fields("Company name").Value
                        Dim SiteName As String = rAssets.Fields("Site name").Value
                        Dim DeviceName As String = rAssets.Fields("Device name").Value
                        Dim DeviceSerialNumber As String = rAssets.Fields("Device serial number").Value
                        Dim DeviceID As String = "at-" & DeviceSerialNumber

                        'Does this clients site already exist?

                        Dim IDSite As Double = RetrieveValue("Sites", "Site", "IDSite", SiteName)

                        ' An asset is only created when the site name is already in Sites;
                        ' otherwise the rows keep 0 or -1 and nothing is added.
                        If IDSite > 0 Then

                            ' The new asset's ID is built as "at-" plus the serial, so the serial
                            ' lookup above finds it on later cycles. The two numeric ids are
                            ' written as they stand.
                            ExecuteCommand("Insert Into Assets (IDSite, IDAssetType, IDModel, Asset, Serial, ID) Values (" & IDSite & ", 10011, 10007, '" & CleanString(DeviceName, False, False, False) & "', '" & CleanString(DeviceSerialNumber, False, False, False) & "', '" & CleanString(DeviceID, False, False, False) & "')")
                            ' Re-read by the same built ID to get the key of the row just
                            ' inserted.
                            Dim IDAsset As Double = RetrieveValue("Assets", "ID", "IDAsset", DeviceID)
                            If IDAsset = 0 Then IDAsset = -1
                            ' Matched by site name, so every unresolved row of that site is given
                            ' this asset, not only rows with this serial.
                            ExecuteCommand("Update Staging SET IDAsset = " & IDAsset & " WHERE [Site name] = '" & CleanString(SiteName, False, False, False) & "' AND (IDAsset = 0 OR IDAsset = -1)")

                        End If

                        rAssets.MoveNext()

                    Loop
                End If
                rAssets.Close()
            Catch ex As Exception
                Debug.Print(ex.Message)
            End Try

            Try                             'Update real alert type ID

                ' Same two-step alert-type resolution as in PrepData, with the same -1 marker for
                ' names that cannot be resolved.
                Dim rAlarms As ADODB.Recordset = RecordsetCreator("Select DISTINCT Name FROM Staging WHERE Name <> '' AND Role = 'ALARM' AND IDAlertType = 0 AND Processing = 1 AND Processed = 0")

                If rAlarms.EOF = False Then

                    Do Until rAlarms.EOF

                        Dim EventType As String = rAlarms.Fields("Name").Value

                        Dim BaseType As String = RetrieveValue("EventTypes", "EventType", "BaseType", EventType)
                        Dim IDAlertType As Double = RetrieveValue("AlertType", "AlertType", "IDAlertType", BaseType)
                        If IDAlertType = 0 Then IDAlertType = -1
                        ExecuteCommand("Update Staging SET IDAlertType = " & IDAlertType & " WHERE name = '" & CleanString(EventType, False, False, False) & "' AND IDAlertType = 0")

                        rAlarms.MoveNext()

                    Loop

                End If

                rAlarms.Close()

            Catch ex As Exception
                Debug.Print(ex.Message)
            End Try

            Try                             'Add any new Tags

                ' Distinct physical tag numbers without a tag yet, each with its tag name and the
                ' asset of the rows carrying it.
                Dim rTags As ADODB.Recordset = RecordsetCreator("Select DISTINCT [Event alarm tag physical id],[Patrol tag name], IDAsset FROM Staging WHERE [Event alarm tag physical id] <> '' AND IDTag = 0  AND Processing = 1 AND Processed = 0")

                If rTags.EOF = False Then

                    Do Until rTags.EOF

                        Dim IDAsset As Double = rTags.Fields("IDAsset").Value
                        Dim TagNumber As String = rTags.Fields("Event alarm tag physical id").Value
                        Dim TagName As String = rTags.Fields("Patrol tag name").Value

                        ' SiteTags stores the physical tag number in its ID column, which is what
                        ' this lookup matches.
                        Dim IDTag As Double = RetrieveValue("SiteTags", "ID", "IDTag", TagNumber)

                        If IDTag = 0 Then               'Add it

                            If IDAsset > 0 Then    'Only if we know which plod first, so no catchalls...

                                ' The site comes from the asset and the route from the site; the
                                ' route lookup matches on IDSite only.
                                Dim IDSite As Double = RetrieveValue("Assets", "IDAsset", "IDSite", IDAsset)
                                Dim IDRoute As Double = RetrieveValue("Routes", "IDSite", "IDRoute", IDSite)

                                If IDRoute = 0 Then 'This site has no route. Add its Route and Schedule
                                    ' FixRoute creates a route named after the site when needed
                                    ' and gives this asset a full schedule; the route id is then
                                    ' read again.
                                    FixRoute(IDSite, IDAsset)
                                    IDRoute = RetrieveValue("Routes", "IDSite", "IDRoute", IDSite)
                                End If

                                ' The new tag is stored under the asset's site, re-read by its
                                ' number to get its key, and then linked to the route.
                                ExecuteCommand("Insert Into SiteTags (IDSite, ID, TagName) Values (" & IDSite & ", '" & CleanString(TagNumber, False, False, False) & "', '" & CleanString(TagName, False, False, False) & "')")
                                IDTag = RetrieveValue("SiteTags", "ID", "IDTag", TagNumber)
                                ExecuteCommand("Insert Into RouteTags (IDRoute, IDTag) VALUES (" & IDRoute & ", " & IDTag & ")")

                            End If

                        End If

                        ' Runs whether or not a tag was added. When the tag stayed unknown, IDTag
                        ' is still 0, so these rows keep no tag and produce no Scans row.
                        ExecuteCommand("Update Staging SET IDTag = " & IDTag & " WHERE [Event alarm tag physical id] = '" & CleanString(TagNumber, False, False, False) & "' AND IDTag = 0")

                        rTags.MoveNext()

                    Loop

                End If

                rTags.Close()

            Catch ex As Exception
                Debug.Print(ex.Message)
            End Try

            'Standard data inserted

            'Register read's as scans
            ExecuteCommand("Insert Into Scans (IDAsset, IDTag, TagNumber, Scanned) SELECT IDAsset, IDTag, [Event alarm tag physical id] AS TagNumber, [Occurrence date] As Scanned FROM Staging WHERE IDTag > 0 AND (Name = 'READ')")

            'Register NOCHIPREAD as alert
            ExecuteCommand("Insert Into Alerts (Started, IDAsset, IDAlertType) SELECT [Entry date] As Started, IDAsset, IDAlertType FROM Staging WHERE IDAsset > 0 AND IDAlertType > 0")

            ExecuteCommand("Update Staging SET Processed = 1 WHERE Processing = 1 AND Processed = 0")
            ' Staging is emptied here without the archive copy that PrepData makes.
            ExecuteCommand("Truncate Table Staging")

            ExecuteCommand("Update Timing SET LastData = GETDATE()")

            Debug.Print(Format(Now, "HH:mm:ss") & Chr(9) & "Data cycle completed")

        Catch ex As Exception

            Debug.Print(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Ensures the site has a route named after it. It then replaces the given asset's schedule
    ''' with fixed hourly start times on every weekday for that route.
    ''' </summary>
    Private Sub FixRoute(IDSite As Double, IDAsset As Double)

        Try                             'Make sure every route has a schedule for every day

            Dim SiteName As String = RetrieveValue("Sites", "IDSite", "Site", IDSite)
            ' Matches on both site and route name, so a route for this site stored under another
            ' name is not reused here.
            Dim IDRoute As Double = RetrieveData("Select IDRoute FROM Routes WHERE IDSite = " & IDSite & " AND Route = '" & CleanString(SiteName, False, False, False) & "'", "IDRoute", False, False)
            If IDRoute = 0 Then
                ExecuteCommand("Insert Into Routes (IDSite, Route) Values (" & IDSite & ", '" & CleanString(SiteName, False, False, False) & "')")
                IDRoute = RetrieveData("Select IDRoute FROM Routes WHERE IDSite = " & IDSite & " AND Route = '" & CleanString(SiteName, False, False, False) & "'", "IDRoute", False, False)
            End If


            ' Skipped when the route could neither be found nor created.
            If IDRoute > 0 Then                   'Run the update for the missing schedule

                ' One batch: it deletes the asset's rows across all routes, then runs 77 inserts.
                ' These are 11 start times from 19:00 through 05:00 on each of the 7 days, all
                ' under the same route.
                Dim sSQL As String = "Delete FROM RouteScheduling WHERE IDAsset = <asset>;
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('MON', '19:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('TUE', '19:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('WED', '19:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('THU', '19:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('FRI', '19:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SAT', '19:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SUN', '19:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('MON', '20:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('TUE', '20:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('WED', '20:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('THU', '20:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('FRI', '20:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SAT', '20:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SUN', '20:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('MON', '21:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('TUE', '21:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('WED', '21:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('THU', '21:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('FRI', '21:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SAT', '21:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SUN', '21:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('MON', '22:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('TUE', '22:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('WED', '22:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('THU', '22:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('FRI', '22:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SAT', '22:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SUN', '22:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('MON', '23:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('TUE', '23:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('WED', '23:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('THU', '23:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('FRI', '23:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SAT', '23:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SUN', '23:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('MON', '00:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('TUE', '00:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('WED', '00:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('THU', '00:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('FRI', '00:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SAT', '00:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SUN', '00:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('MON', '01:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('TUE', '01:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('WED', '01:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('THU', '01:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('FRI', '01:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SAT', '01:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SUN', '01:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('MON', '02:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('TUE', '02:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('WED', '02:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('THU', '02:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('FRI', '02:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SAT', '02:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SUN', '02:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('MON', '03:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('TUE', '03:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('WED', '03:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('THU', '03:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('FRI', '03:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SAT', '03:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SUN', '03:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('MON', '04:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('TUE', '04:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('WED', '04:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('THU', '04:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('FRI', '04:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SAT', '04:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SUN', '04:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('MON', '05:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('TUE', '05:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('WED', '05:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('THU', '05:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('FRI', '05:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SAT', '05:00', <asset>, <route>);
Insert Into RouteScheduling(DayName, Start, IDAsset, IDRoute) Values ('SUN', '05:00', <asset>, <route>);"

                ' Placeholders are filled by text replacement, and the Double ids turn into plain
                ' text. E.g. route 42 and asset 7 replace "<route>" with 42 and "<asset>" with 7.
                sSQL = sSQL.Replace("<route>", IDRoute)
                sSQL = sSQL.Replace("<asset>", IDAsset)
                ' Sent as a single command, so the delete and all inserts go through one
                ' ExecuteCommand call.
                ExecuteCommand(sSQL)

            End If

        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reports whether a file cannot be opened for exclusive reading. It tries FileShare.None and
    ''' closes the stream at once. Any exception, such as the file being held by another program or
    ''' being missing, leaves the result True.
    ''' </summary>
    Private Function IsOpen(Path As String) As Boolean

        Dim IsOpenFile As Boolean = True

        Try

            Dim stream = File.Open(Path, FileMode.Open, FileAccess.Read, FileShare.None)
            stream.Close()
            IsOpenFile = False

        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try

        Return IsOpenFile

    End Function

    Private Sub ProcessFiles()

        Try

            ' Every running process named Excel is killed before workbooks are opened, so
            ' instances left from an earlier cycle do not keep files locked. A failure to kill any
            ' one process is ignored.
            Dim xlProcesses() As Process = Process.GetProcessesByName("Excel")
            For Each xlProcess As Process In xlProcesses

                Try
                    xlProcess.Kill()
                Catch ex As Exception

                End Try

            Next

            Debug.Print(Format(Now, "HH:mm:ss") & Chr(9) & "File process started")

            ' Every *.xlsx file anywhere under the data folder, including its subfolders.
            Dim Dir As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(My.Settings.DataFolder, FileIO.SearchOption.SearchAllSubDirectories, "*.xlsx")

            ' The SQL connection is opened only when there is at least one file, and it is shared
            ' by every bulk copy in the loop.
            If Dir.Count > 0 Then

                Dim conn As SqlClient.SqlConnection
                conn = New SqlClient.SqlConnection(My.Settings.SqlConnectionString)
                conn.Open()

                For Each Path As String In Dir

                    ' Locked files are skipped and stay in place, so they are tried again on a
                    ' later tick.
                    If IsOpen(Path) = False Then

                        Try

                            'Init tests
                            Dim Detector As String = ""
                            ' Starts True: a file is rejected only when its first sheet's A1 text
                            ' matches neither accepted header.
                            Dim Import As Boolean = True
                            Dim SheetName As String = ""

                            'Validation tests

                            Try

                                xlsApp = New EXCEL.Application()
                                xlsWorkBook = xlsApp.Workbooks.Open(Path)

                                ' Only the first sheet is checked, because of the Exit For. Its
                                ' name and A1 text decide the import.
                                For Each xlsWorkSheet In xlsWorkBook.Sheets

                                    SheetName = xlsWorkSheet.Name
                                    ' ReadCell reads from xlsWorkSheet, which this loop has just
                                    ' set, so it must be called inside the loop.
                                    Detector = ReadCell("A", 1)
                                    If Not Detector = "Occurrence date" And Not Detector = "Id" Then
                                        Import = False
                                    End If
                                    Exit For

                                Next

                                ' The workbook and Excel are closed before the OLE DB read opens
                                ' the same file.
                                xlsWorkBook.Close()
                                xlsApp.Quit()
                                xlsApp = Nothing

                            Catch ex As Exception
                                Debug.Print(ex.Message)
                            End Try

                            If Import Then

                                Try

                                    ' Reads the workbook through the ACE OLE DB provider rather
                                    ' than Excel automation; the path is quoted into the
                                    ' connection string.
                                    Dim excelConnection As New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source='" & Path & "';Extended Properties=Excel 8.0;")
                                    excelConnection.Open()
                                    ' A worksheet is addressed as its name followed by $, e.g.
                                    ' Sheet1 becomes [Sheet1$].
                                    Dim excelCommand As OleDbCommand = New OleDbCommand("Select * FROM [" & SheetName & "$]", excelConnection)

                                    Using sqlBulk As New SqlBulkCopy(conn)

                                        Try

                                            ' "Occurrence date" headers go to Staging and "Id"
                                            ' headers to StagingExtended, which PrepData later
                                            ' merges into Staging.
                                            If Detector = "Occurrence date" Then
                                                sqlBulk.DestinationTableName = "Staging"
                                            End If

                                            If Detector.ToUpper = "ID" Then
                                                sqlBulk.DestinationTableName = "StagingExtended"
                                            End If


                                            Dim reader As OleDbDataReader = excelCommand.ExecuteReader()
                                            ' No column mappings are set, so SqlBulkCopy pairs the
                                            ' sheet's columns with the table's by position. The
                                            ' sheet's column order has to match the target table.
                                            sqlBulk.WriteToServer(reader)
                                            reader.Close()

                                        Catch ex As Exception
                                            Debug.Print(ex.Message)
                                            ' A failed copy keeps the file out of both Imported
                                            ' and Broken, so it stays where it is and is tried
                                            ' again next cycle.
                                            Import = False
                                        End Try

                                    End Using

                                    ' The reader and connection are closed before the move, so the
                                    ' file is no longer held open.
                                    excelCommand.Cancel()
                                    excelConnection.Close()
                                    excelCommand.Dispose()
                                    excelConnection.Dispose()

                                    Try

                                        If Import Then
                                            ' The target is the same path with Imports replaced by
                                            ' Imported, e.g. ...\Imports\a.xlsx becomes
                                            ' ...\Imported\a.xlsx. An existing file there is
                                            ' deleted first, because File.Move does not overwrite.
                                            If File.Exists(Path.Replace("Imports", "Imported")) Then
                                                File.Delete(Path.Replace("Imports", "Imported"))
                                            End If
                                            File.Move(Path, Path.Replace("Imports", "Imported"))
                                        End If
                                    Catch ex As Exception

                                    End Try

                                Catch ex As Exception
                                    Debug.Print(ex.Message)
                                End Try

                            Else

                                Try

                                    ' Files whose header was not recognised go to the matching
                                    ' Broken path in the same way.
                                    If File.Exists(Path.Replace("Imports", "Broken")) Then
                                        File.Delete(Path.Replace("Imports", "Broken"))
                                    End If
                                    File.Move(Path, Path.Replace("Imports", "Broken"))
                                Catch ex As Exception

                                End Try

                            End If

                        Catch ex As Exception

                            Debug.Print(ex.Message)

                        End Try

                    Else

                        Debug.Print(Format(Now, "HH:mm:ss") & Chr(9) & "File " & Path & " in use")

                    End If

                Next

                conn.Close()
                conn.Dispose()

            End If

        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try

        Debug.Print(Format(Now, "HH:mm:ss") & Chr(9) & "File process completed")

    End Sub

    ''' <summary>
    ''' Take-on loader following the ProcessFiles pattern, but for the take-on folder. It accepts a
    ''' workbook whose sheet name contains DETAILS and whose A1 reads "Patrol id", and bulk-copies
    ''' that sheet into TakeOn. Every examined file, accepted or not, is then moved to SitesBackups.
    ''' </summary>
    Private Sub ProcessTakeOns()

        Try

            Dim xlProcesses() As Process = Process.GetProcessesByName("Excel")
            For Each xlProcess As Process In xlProcesses

                Try
                    xlProcess.Kill()
                Catch ex As Exception

                End Try

            Next

            Debug.Print(Format(Now, "HH:mm:ss") & Chr(9) & "File process started")

            Dim Dir As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(My.Settings.TakeonFolder, FileIO.SearchOption.SearchAllSubDirectories, "*.xlsx")

            If Dir.Count > 0 Then

                Dim conn As SqlClient.SqlConnection
                conn = New SqlClient.SqlConnection(My.Settings.SqlConnectionString)
                conn.Open()

                For Each Path As String In Dir

                    If IsOpen(Path) = False Then

                        Try

                            'Init tests
                            Dim Detector As String = ""
                            ' Starts False here: a file is imported only when a matching sheet is
                            ' found.
                            Dim Import As Boolean = False
                            Dim SheetName As String = ""

                            'Validation tests

                            Try

                                xlsApp = New EXCEL.Application()
                                xlsWorkBook = xlsApp.Workbooks.Open(Path)

                                For Each xlsWorkSheet In xlsWorkBook.Sheets

                                    ' Case-insensitive, e.g. "Site Details" qualifies. The loop
                                    ' does not stop at the first match, so a later matching sheet
                                    ' replaces SheetName and Detector.
                                    If xlsWorkSheet.Name.ToUpper.Contains("DETAILS") Then

                                        SheetName = xlsWorkSheet.Name
                                        Detector = ReadCell("A", 1)
                                        If Detector = "Patrol id" Then
                                            Import = True
                                        End If

                                    End If

                                Next

                                xlsWorkBook.Close()
                                xlsApp.Quit()
                                xlsApp = Nothing

                            Catch ex As Exception
                                Debug.Print(ex.Message)
                            End Try

                            If Import Then

                                Try

                                    Dim excelConnection As New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source='" & Path & "';Extended Properties=Excel 8.0;")
                                    excelConnection.Open()
                                    Dim excelCommand As OleDbCommand = New OleDbCommand("Select * FROM [" & SheetName & "$]", excelConnection)

                                    Using sqlBulk As New SqlBulkCopy(conn)

                                        Try

                                            If Detector = "Patrol id" Then
                                                sqlBulk.DestinationTableName = "TakeOn"
                                            End If


                                            Dim reader As OleDbDataReader = excelCommand.ExecuteReader()

                                            sqlBulk.WriteToServer(reader)
                                            reader.Close()

                                        Catch ex As Exception
                                            Debug.Print(ex.Message)
                                        End Try

                                    End Using

                                    excelCommand.Cancel()
                                    excelConnection.Close()
                                    excelCommand.Dispose()
                                    excelConnection.Dispose()

                                    Try

                                        ' The target replaces Sites with SitesBackups, e.g.
                                        ' ...\Sites\b.xlsx becomes ...\SitesBackups\b.xlsx. An
                                        ' existing copy there is removed first.
                                        If File.Exists(Path.Replace("Sites", "SitesBackups")) Then
                                            File.Delete(Path.Replace("Sites", "SitesBackups"))
                                        End If
                                        File.Move(Path, Path.Replace("Sites", "SitesBackups"))

                                    Catch ex As Exception

                                    End Try

                                Catch ex As Exception
                                    Debug.Print(ex.Message)
                                End Try

                            Else

                                ' Rejected take-on files are moved to the same backup folder, so
                                ' nothing is left behind to retry.
                                Try

                                    If File.Exists(Path.Replace("Sites", "SitesBackups")) Then
                                        File.Delete(Path.Replace("Sites", "SitesBackups"))
                                    End If
                                    File.Move(Path, Path.Replace("Sites", "SitesBackups"))

                                Catch ex As Exception

                                End Try

                            End If

                        Catch ex As Exception

                            Debug.Print(ex.Message)

                        End Try

                    Else

                        Debug.Print(Format(Now, "HH:mm:ss") & Chr(9) & "File " & Path & " in use")

                    End If

                Next

                conn.Close()
                conn.Dispose()

            End If

        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try

        Debug.Print(Format(Now, "HH:mm:ss") & Chr(9) & "File process completed")

    End Sub


    ''' <summary>
    ''' Returns the content of one cell of xlsWorkSheet, addressed by column letter and row, e.g.
    ''' "A" and 1 read A1. Any error gives "".
    ''' </summary>
    Private Function ReadCell(Col As String, Row As Integer, Optional bForceValue As Boolean = False) As String

        Dim Cellvalue As String = ""

        Try

            Col = Trim(Col)
            Dim sCell As String = Col & Row
            Dim xlCell As EXCEL.Range = xlsWorkSheet.Range(sCell)
            ' Text is the cell as displayed, with its number format applied.
            Cellvalue = xlCell.Text

            bForceValue = True

            If Cellvalue = "" Or bForceValue Then
                Cellvalue = xlCell.Value
            End If

            ' An empty cell's Value is Nothing; it becomes "" so callers always get a string to
            ' compare.
            If Cellvalue Is Nothing Then
                Cellvalue = ""
            End If

        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try

        Return Cellvalue

    End Function

    ''' <summary>
    ''' Marks the start of a press on the feedback list; MouseUp clears it.
    ''' </summary>
    Private Sub lstFeedback_MouseDown(sender As Object, e As MouseEventArgs)

        drag = True

    End Sub

    Private Sub lstFeedback_MouseMove(sender As Object, e As MouseEventArgs)

        If drag Then

        End If

    End Sub

    Private Sub lstFeedback_MouseUp(sender As Object, e As MouseEventArgs)
        drag = False
    End Sub

    ''' <summary>
    ''' Writes to the on-screen list, newest first. Each entry is the time as HH:mm:ss, a tab and
    ''' the message, inserted at position 0. Errors while adding the entry are ignored.
    ''' </summary>
    Sub Feedback(Message As String)

        Try
            lstFeedback.Items.Insert(0, Format(Now, "HH:mm:ss") & Chr(9) & Message)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' For each ImportSchedules row, it looks up the client and the asset by name and writes both
    ''' ids back onto that row, matched by IDImport.
    ''' </summary>
    Private Sub FixSchedules()

        Try

            Dim rSchedules As ADODB.Recordset = RecordsetCreator("SELECT IDImport, IDSite, IDRoute, IDSchedule, IDAsset, Site, Route, DayName, Start, Asset, Client, Correct FROM ImportSchedules")

            If rSchedules.EOF = False Then

                Do Until rSchedules.EOF

                    Dim IDImport As Double = rSchedules.Fields("IDImport").Value
                    Dim Asset As String = rSchedules.Fields("Asset").Value
                    Dim Client As String = rSchedules.Fields("Client").Value

                    Dim IDClient As Double = RetrieveValue("Clients", "Client", "IDClient", Client)
                    Dim IDAsset As Double = RetrieveValue("Assets", "Asset", "IDAsset", Asset)

                    ' The ids are written as RetrieveValue returns them, so a name with no match
                    ' stores whatever that lookup gives for a miss.
                    ExecuteCommand("Update ImportSchedules SET IDAsset = " & IDAsset & ", IDClient = " & IDClient & " WHERE IDImport = " & IDImport)

                    rSchedules.MoveNext()

                Loop

            End If

            rSchedules.Close()

        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try

    End Sub

End Class
