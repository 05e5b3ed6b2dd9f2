''' <summary>
''' Installs or uninstalls a home-screen plugin that is described by an XML file in the executable's
''' folder. Main reads the plugin's name from that file, and on install also its position. It then
''' updates the settings under the home-screen registry key and rewrites the layout files that match
''' the primary screen's size, in both orientations. Install adds the name to the Plugins list,
''' places it in the Order attribute of ExtensibilityXML, clears the cached default settings and
''' replaces the plugin's Layer elements. Uninstall removes the name from each of the same places.
''' Each helper opens, changes and closes its own registry key or file.
''' </summary>
Module Main

    ''' <summary>
    ''' args(0) is the switch, "-i" or "-u", matched without regard to case. The remaining arguments
    ''' are rejoined with spaces, so "-i My Plugin.xml" names "My Plugin.xml". With fewer than two
    ''' arguments nothing happens, and any other switch does nothing once the file has been read.
    ''' </summary>
    Public Sub Main(ByVal args As String())
        If (args.Length > 1) Then
            Dim pluginFileName = String.Join(" ", args, 1, args.Length - 1)
            Dim appPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
            ' The file is looked up beside the executable, not in the working directory.
            Dim pluginFilePath = System.IO.Path.Combine(appPath, pluginFileName)

            If (System.IO.File.Exists(pluginFilePath)) Then
                Dim plgFileXml = New System.Xml.XmlDocument
                ' With no resolver, external DTDs and entities are not fetched while the file
                ' loads.
                plgFileXml.XmlResolver = Nothing
                plgFileXml.Load(pluginFilePath)

                Dim pluginNameXN = plgFileXml.SelectSingleNode("/plugin/name")

                If (pluginNameXN IsNot Nothing) Then
                    Dim pluginName = pluginNameXN.InnerText.Trim

                    ' The primary screen's bounds decide which layout files are touched.
                    Dim screenBounds = Screen.PrimaryScreen.Bounds

                    Select Case args(0).ToLower
                        Case "-i"
                            Dim pluginPositionXN = plgFileXml.SelectSingleNode("/plugin/position")

                            If (pluginPositionXN IsNot Nothing) Then
                                If (IsNumeric(pluginPositionXN.InnerText.Trim)) Then
                                    ' IsNumeric also accepts values such as "2.6", which CInt
                                    ' rounds to 3.
                                    Dim pluginPosition = CInt(pluginPositionXN.InnerText.Trim)

                                    AddToCHomePagesReg(pluginName, pluginPosition)

                                    ' A 480x800 screen updates both the 480x800 and 800x480 files.
                                    ' A square screen has only one file, so it gets one call and
                                    ' the same file is not processed twice.
                                    If (screenBounds.Width <> screenBounds.Height) Then
                                        AddLayoutToCpr(pluginName, screenBounds.Width, screenBounds.Height, plgFileXml)
                                        AddLayoutToCpr(pluginName, screenBounds.Height, screenBounds.Width, plgFileXml)
                                    Else
                                        AddLayoutToCpr(pluginName, screenBounds.Width, screenBounds.Height, plgFileXml)
                                    End If
                                Else
                                    MsgBox("Plugin position invalid.")
                                End If
                            Else
                                MsgBox("Plugin position not defined.")
                            End If

                        Case "-u"
                            RemoveFromCHomePagesReg(pluginName)

                            If (screenBounds.Width <> screenBounds.Height) Then
                                RemoveLayoutFromCpr(pluginName, screenBounds.Width, screenBounds.Height)
                                RemoveLayoutFromCpr(pluginName, screenBounds.Height, screenBounds.Width)
                            Else
                                RemoveLayoutFromCpr(pluginName, screenBounds.Width, screenBounds.Height)
                            End If
                    End Select
                Else
                    MsgBox("Plugin name not defined.")
                End If
            Else
                MsgBox(pluginFileName & " does not exist.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing at all if the main key cannot be opened for writing. pluginPosition is a
    ''' zero-based index into the Order list.
    ''' </summary>
    Private Sub AddToCHomePagesReg(ByVal pluginName As String, ByVal pluginPosition As Integer)
        Dim regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\CHome\", True)

        If (regKey IsNot Nothing) Then
            Dim plgs = CStr(regKey.GetValue("Plugins", ""))

            ' An empty or blank list is replaced outright by just this name.
            If (plgs.Trim <> "") Then
                Dim plgsArray = plgs.Trim.Split(";"c)
                Dim found = False

                For Each plgsE In plgsArray
                    ' Entries are compared after trimming, with exact case.
                    If (plgsE.Trim = pluginName) Then
                        found = True
                        Exit For
                    End If
                Next

                ' The name is appended only when absent, so reinstalling never duplicates it in
                ' Plugins.
                If (found = False) Then
                    Dim plgsList = New ArrayList
                    plgsList.AddRange(plgsArray)
                    plgsList.Add(pluginName)

                    regKey.SetValue("Plugins", String.Join(";", DirectCast(plgsList.ToArray(GetType(String)), String())))
                End If
            Else
                regKey.SetValue("Plugins", pluginName)
            End If

            Dim extChanged = False

            Dim ext = CStr(regKey.GetValue("ExtensibilityXML", ""))

            If (ext.Trim <> "") Then
                ' The pluginsOrderRegEx resource must define a group named pluginOrder. If it does
                ' not match, ext stays unchanged and nothing is written.
                Dim match = System.Text.RegularExpressions.Regex.Match(ext, My.Resources.pluginsOrderRegEx)

                If (match.Success) Then
                    Dim pluginsOrder = match.Groups("pluginOrder").Value

                    If (pluginsOrder.Trim <> "") Then
                        Dim pluginsOrderArr = New ArrayList
                        pluginsOrderArr.AddRange(pluginsOrder.Trim.Split(";"c))

                        ' Removing first makes a reinstall move the entry instead of duplicating
                        ' it. ArrayList.Remove drops only the first exact, case-sensitive match.
                        pluginsOrderArr.Remove(pluginName)

                        ' With order "a;b;c", position 1 gives "a;new;b;c". Position 5 fails the
                        ' test (2 >= 5), so the name is appended, giving "a;b;c;new".
                        If (pluginsOrderArr.Count - 1 >= pluginPosition) Then
                            pluginsOrderArr.Insert(pluginPosition, pluginName)
                        Else
                            pluginsOrderArr.Add(pluginName)
                        End If

                        ' Replace rewrites every match, and each whole match becomes Order="...".
                        ' The pattern therefore has to cover the complete attribute, including its
                        ' name and quotes.
                        ext = System.Text.RegularExpressions.Regex.Replace(ext, My.Resources.pluginsOrderRegEx, String.Format("Order=""{0}""", String.Join(";", DirectCast(pluginsOrderArr.ToArray(GetType(String)), String()))))
                        extChanged = True
                    Else
                        ' An empty order list becomes a list holding only this plugin.
                        ext = System.Text.RegularExpressions.Regex.Replace(ext, My.Resources.pluginsOrderRegEx, String.Format("Order=""{0}""", pluginName))
                        extChanged = True
                    End If
                End If
            Else
                ' With no existing XML, the resource template receives the name through its {0}
                ' placeholder.
                ext = String.Format(My.Resources.extensibilityXml, pluginName)
                extChanged = True
            End If

            ' ExtensibilityXML and DefaultXML always receive identical text.
            If (extChanged = True) Then
                regKey.SetValue("ExtensibilityXML", ext)
                regKey.SetValue("DefaultXML", ext)
            End If

            regKey.Close()

            ' All values under DefaultSettings are deleted, then the plugin's own subkey tree is
            ' removed. The exception raised when that subkey is absent is swallowed.
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Security\CHome\DefaultSettings\", True)

            If (regKey IsNot Nothing) Then
                For Each vn In regKey.GetValueNames()
                    regKey.DeleteValue(vn, False)
                Next

                regKey.Close()

                Try
                    Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(String.Format("Security\CHome\DefaultSettings\{0}", pluginName))
                Catch
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reverses AddToCHomePagesReg. It also deletes a subkey named after the plugin under the main
    ''' key.
    ''' </summary>
    Private Sub RemoveFromCHomePagesReg(ByVal pluginName As String)
        Dim regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\CHome\", True)

        If (regKey IsNot Nothing) Then
            Dim plgs = CStr(regKey.GetValue("Plugins", ""))

            If (plgs.Trim <> "") Then
                ' Unlike the install path, the list is split without trimming first, so outer
                ' entries keep their surrounding whitespace when rejoined.
                Dim plgsArray = plgs.Split(";"c)
                Dim found = False

                For Each plgsE In plgsArray
                    If (plgsE.Trim = pluginName) Then
                        found = True
                        Exit For
                    End If
                Next

                If (found = True) Then
                    Dim plgsList = New ArrayList
                    plgsList.AddRange(plgsArray)
                    ' Array.Find returns the first entry whose trimmed text matches, with its
                    ' original spacing. That lets ArrayList.Remove find the exact element. Only
                    ' one occurrence is removed.
                    plgsList.Remove(Array.Find(plgsArray, Function(plgsE) plgsE.Trim = pluginName))

                    regKey.SetValue("Plugins", String.Join(";", DirectCast(plgsList.ToArray(GetType(String)), String())))
                End If
            End If

            Dim ext = CStr(regKey.GetValue("ExtensibilityXML", ""))

            If (ext.Trim <> "") Then
                Dim match = System.Text.RegularExpressions.Regex.Match(ext, My.Resources.pluginsOrderRegEx)

                If (match.Success) Then
                    Dim pluginsOrder = match.Groups("pluginOrder").Value

                    If (pluginsOrder.Trim <> "") Then
                        Dim pluginsOrderArr = New ArrayList
                        pluginsOrderArr.AddRange(pluginsOrder.Trim.Split(";"c))

                        ' This removal needs an exact match. If the name is absent, the Order
                        ' value is written back unchanged, and removing the only entry leaves
                        ' Order="".
                        pluginsOrderArr.Remove(pluginName)

                        ext = System.Text.RegularExpressions.Regex.Replace(ext, My.Resources.pluginsOrderRegEx, String.Format("Order=""{0}""", String.Join(";", DirectCast(pluginsOrderArr.ToArray(GetType(String)), String()))))

                        regKey.SetValue("ExtensibilityXML", ext)
                        regKey.SetValue("DefaultXML", ext)
                    End If
                End If
            End If

            Try
                ' Failures here, such as the subkey not existing, are ignored so the cleanup below
                ' still runs.
                regKey.DeleteSubKeyTree(pluginName)
            Catch ex As Exception
            End Try

            regKey.Close()

            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Security\CHome\DefaultSettings\", True)

            If (regKey IsNot Nothing) Then
                For Each vn In regKey.GetValueNames()
                    regKey.DeleteValue(vn, False)
                Next

                regKey.Close()

                Try
                    Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(String.Format("Security\CHome\DefaultSettings\{0}", pluginName))
                Catch
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rewrites one layout file for the given dimensions. It removes the plugin's existing Expanded
    ''' and Condensed layers and its name comments, then appends the matching layout from the plugin
    ''' file. If the file is missing or has no Form root, nothing is saved.
    ''' </summary>
    Private Sub AddLayoutToCpr(ByVal pluginName As String, ByVal screenWidth As Integer, ByVal screenHeight As Integer, ByVal plgFileXml As System.Xml.XmlDocument)
        ' Width 480 and height 800 give a file name ending "_480x800.cpr" under the \Windows
        ' folder.
        Dim cprFilePath = String.Format("\Windows\Titanium_{0}x{1}.cpr", screenWidth, screenHeight)

        If (System.IO.File.Exists(cprFilePath)) Then
            Dim cprXmlFile = New System.Xml.XmlDocument()
            cprXmlFile.XmlResolver = Nothing
            cprXmlFile.Load(cprFilePath)

            Dim cformXN = cprXmlFile.SelectSingleNode("/Form")

            If (cformXN IsNot Nothing) Then
                Dim layerXNs = cformXN.SelectNodes(String.Format("Layer[@ID='{0}Expanded']", pluginName))

                For Each layerXN As System.Xml.XmlNode In layerXNs
                    cformXN.RemoveChild(layerXN)
                Next

                layerXNs = cformXN.SelectNodes(String.Format("Layer[@ID='{0}Condensed']", pluginName))

                For Each layerXN As System.Xml.XmlNode In layerXNs
                    cformXN.RemoveChild(layerXN)
                Next

                ' Only comments that are direct children of Form are checked. A comment is removed
                ' when its trimmed text equals the plugin name, ignoring case.
                layerXNs = cformXN.SelectNodes("comment()")

                For Each commentXN As System.Xml.XmlNode In layerXNs
                    If (commentXN.InnerText.Trim.ToLower = pluginName.ToLower) Then
                        cformXN.RemoveChild(commentXN)
                    End If
                Next

                ' A layout is chosen only when both attributes equal the dimensions exactly.
                Dim layout = plgFileXml.SelectSingleNode(String.Format("/plugin/layouts/layout[@screenWidth='{0}' and @screenHeight='{1}']", screenWidth, screenHeight))

                If (layout IsNot Nothing) Then
                    ' Reassigning InnerXml reparses all of Form's content, and the plugin's markup
                    ' lands after every existing child.
                    cformXN.InnerXml &= layout.InnerXml
                End If

                ' The file is saved even without a matching layout, so the old layers are still
                ' stripped.
                cprXmlFile.Save(cprFilePath)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Performs the same three removals as AddLayoutToCpr but appends nothing. The file is saved
    ''' whenever a Form root exists.
    ''' </summary>
    Private Sub RemoveLayoutFromCpr(ByVal pluginName As String, ByVal screenWidth As Integer, ByVal screenHeight As Integer)
        Dim cprFilePath = String.Format("\Windows\Titanium_{0}x{1}.cpr", screenWidth, screenHeight)

        If (System.IO.File.Exists(cprFilePath)) Then
            Dim cprXmlFile = New System.Xml.XmlDocument()
            cprXmlFile.XmlResolver = Nothing
            cprXmlFile.Load(cprFilePath)

            Dim cformXN = cprXmlFile.SelectSingleNode("/Form")

            If (cformXN IsNot Nothing) Then
                Dim layerXNs = cformXN.SelectNodes(String.Format("Layer[@ID='{0}Expanded']", pluginName))

                For Each layerXN As System.Xml.XmlNode In layerXNs
                    cformXN.RemoveChild(layerXN)
                Next

                layerXNs = cformXN.SelectNodes(String.Format("Layer[@ID='{0}Condensed']", pluginName))

                For Each layerXN As System.Xml.XmlNode In layerXNs
                    cformXN.RemoveChild(layerXN)
                Next

                layerXNs = cformXN.SelectNodes("comment()")

                For Each commentXN As System.Xml.XmlNode In layerXNs
                    If (commentXN.InnerText.Trim.ToLower = pluginName.ToLower) Then
                        cformXN.RemoveChild(commentXN)
                    End If
                Next

                cprXmlFile.Save(cprFilePath)
            End If
        End If
    End Sub

End Module
