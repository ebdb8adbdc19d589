Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Navigation
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Xml
Imports Telerik.Windows.Zip
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Public Class MainWindow

    Dim imageCount As Integer = 0
    ''' <summary>
    ''' Relative name of the page file currently shown. It is resolved against the working directory
    ''' that MainWindow_Loaded sets to the program folder. Populate, RadMenuItem_Click and the add,
    ''' edit and import handlers reassign it.
    ''' </summary>
    Dim currentPage As String
    ''' <summary>
    ''' Title of the page currently shown. It is used in the title label and to find the page's menu
    ''' item and its entry in pages.xml.
    ''' </summary>
    Dim currentTitle As String
    ''' <summary>
    ''' Cache file name of the image being added. addButton_Click sets it and imagecompleted reads
    ''' it when the download finishes. Populate, delPage_Click and exportpage_Click also assign it
    ''' while they loop over a page's entries.
    ''' </summary>
    Dim currentimage As String
    ''' <summary>
    ''' Mirrors the autoplay setting and the playgifs menu check.
    ''' </summary>
    Dim autoplay As Boolean
    ''' <summary>
    ''' When True, deleting an image or a page first asks for a Yes/No confirmation. It is loaded
    ''' from settings in MainWindow_Loaded and changed by condel_Click.
    ''' </summary>
    Dim confirm As Boolean
    ''' <summary>
    ''' Scratch document and node list shared by several handlers. Each handler creates a new
    ''' document and reassigns the list before reading it, so nothing carries over between calls.
    ''' </summary>
    Dim m_xmld As XmlDocument
    Dim m_nodelist As XmlNodeList
    ''' <summary>
    ''' The handlers that read pages.xml declare their own local xld, so those loads do not go into
    ''' this field.
    ''' </summary>
    Dim xld As XmlDocument
    ''' <summary>
    ''' Set to the page's root node while a handler walks its URL entries.
    ''' </summary>
    Dim curr_node As XmlNode
    ''' <summary>
    ''' Full path of the download target under the images folder. downloadImage writes it and
    ''' imagecompleted reads it back to load and re-encode the file.
    ''' </summary>
    Dim currentfile As String
    ''' <summary>
    ''' One WebClient serves every download. Its completion handler is attached once in
    ''' MainWindow_Loaded. Only one download runs at a time because the URL box and Add button stay
    ''' disabled until it completes or is cancelled.
    ''' </summary>
    Dim cln As WebClient = New WebClient
    Dim lezip As ZipPackage

    'The basic height and width of the stackpanel 
    'and image to hold the image, textbox, and button
    Dim stackheight As Integer = 320
    ''' <summary>
    ''' imageheight is used as both the width and the height of each thumbnail and as the width of
    ''' its stack. The size handlers always change it together with stackheight, as the pairs
    ''' 100/220, 200/320 and 300/420. The extra 120 in height holds the 25-high textbox and two
    ''' 30-high buttons with their 5-unit margins: 35 + 40 + 40 = 115.
    ''' </summary>
    Dim imageheight As Integer = 200
    ''' <summary>
    ''' Mirrors the aspect-ratio setting. True gives thumbnails Stretch.Uniform, False gives
    ''' Stretch.Fill.
    ''' </summary>
    Dim aspectr As Boolean

    'Added Booleans to hold the status of the settings menu
    Dim smalli As Boolean
    Dim mediumi As Boolean
    Dim largei As Boolean

    'Bitmaps to hold the image from the web or harddrive
    Dim bitmap1 As BitmapImage
    Dim objImage As BitmapImage = New BitmapImage

    'New Dispatchertimer to handle the garbage collection
    Dim mytimer As DispatcherTimer = New DispatcherTimer

    'Closing event
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Saves the window size, maximized state and topmost choice to user settings, which
        ' MainWindow_Loaded restores. Save must run here or the changes are lost when the process
        ' ends.
        My.Settings.height = Me.Height
        My.Settings.width = Me.Width

        'Check and see if Maximized is enabled
        If Me.WindowState = WindowState.Normal Then
            My.Settings.maximized = False
        End If
        ' A minimized window matches neither check, so the maximized value stored earlier is kept
        ' unchanged.
        If Me.WindowState = WindowState.Maximized Then
            My.Settings.maximized = True
        End If

        'Check and see if topmost is on
        If stayon.IsChecked = True Then
            My.Settings.ontop = True
        Else
            My.Settings.ontop = False
        End If
        My.Settings.Save()
    End Sub

    'Initialization function to launch
    'components (Dispatcher timer) when the window is created

    Private Sub MainWindow_Initialized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Initialized
        ' Initialized fires before Loaded. MainWindow_Loaded applies the same state again after
        ' restoring Height and Width.
        If My.Settings.maximized = True Then
            Me.WindowState = WindowState.Maximized
        Else
            Me.WindowState = WindowState.Normal
        End If

        ' The DispatcherTimer ticks on the UI thread every 5000 ms (5 seconds) and forces a full
        ' garbage collection for as long as the window lives.
        mytimer.Interval = TimeSpan.FromMilliseconds(5000)

        AddHandler mytimer.Tick, AddressOf mytimer_Tick
        AddHandler objImage.DownloadCompleted, AddressOf objImage_DownloadCompleted
        mytimer.Start()

    End Sub

    Private Sub mytimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        GC.Collect()
    End Sub

    'Handle when someone clicks on the Image to open it in another window
    Private Sub image_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        ' The sender is the thumbnail Image. Its Tag holds the URL text that Populate or
        ' imagecompleted assigned.
        Dim sourceimg As Image = sender
        Dim viewwindow As New ImageViewer
        ' The viewer is given the address the user originally entered, not the cached copy in the
        ' images folder.
        viewwindow.wb1.Source = New Uri(sourceimg.Tag)

        viewwindow.Title = "Image - " & sourceimg.Tag
        ' The viewer is sized from the image source's own dimensions plus fixed amounts. For
        ' example, a source 400 wide and 300 high gives a viewer 458 wide and 370 high.
        viewwindow.Height = sourceimg.Source.Height + 70
        viewwindow.Width = sourceimg.Source.Width + 58

        viewwindow.Show()
        Exit Sub
    End Sub


    'Button 1 - Copy URL to clipboard
    Private Sub Butt1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The Copy URL button's Tag holds the URL, set when its stack was built.
        Dim button1 As Button = sender

        'Copy
        Clipboard.SetText(button1.Tag)
        Status1.Content = button1.Tag & " was copied to the clipboard"
        Exit Sub
    End Sub

    'Button 2 - Delete Image
    Private Sub Butt2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim button2 As Button = sender
        ' found means the deletion goes ahead: either the user answered Yes, or confirmation is
        ' switched off.
        Dim found As Boolean = False

        'Check if the Confirm box is checked. Do not confirm is user has unchecked the menu
        If confirm = True Then
            Dim Result As MessageBoxResult = MessageBox.Show("Are you sure you want to delete this image?", "Confirm", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question)
            If Result = MessageBoxResult.Yes Then
                found = True
            Else
                found = False
            End If
        Else
            found = True
        End If


        If found = True Then
            ' The page file is reloaded from disk, so the entry removed is the one currently
            ' stored rather than a stale in-memory copy.
            m_xmld = New XmlDocument()
            m_xmld.XmlResolver = Nothing
            m_xmld.Load(currentPage)
            ' "/Page" selects only the root element, so for a well-formed page file the loop body
            ' runs once.
            m_nodelist = m_xmld.SelectNodes("/Page")

            For Each node As Object In m_nodelist
                Dim currName As Object = node.Attributes.GetNamedItem("Name").Value

                curr_node = node

                Dim itemnumber As Integer
                Dim stackpan As StackPanel
                Dim img As Image

                'Find which item was clicked from the collection
                itemnumber = mainPanel.Children.IndexOf(button2.Parent)

                stackpan = DirectCast(button2.Parent, StackPanel)
                ' Children(0) is the Image because every stack is built in the order image,
                ' textbox, copy button, delete button.
                img = DirectCast(stackpan.Children(0), Image)

                'Cleanup event
                img.Source = Nothing
                GC.Collect()

                'If file exists, delete from harddrive
                If File.Exists(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName) & "\images\" & curr_node.ChildNodes.Item(itemnumber).Attributes.GetNamedItem("File").Value.ToString) Then
                    File.Delete(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName) & "\images\" & curr_node.ChildNodes.Item(itemnumber).Attributes.GetNamedItem("File").Value.ToString)
                End If

                ' Removes the URL element through its parent. The change is written to disk by the
                ' Save that follows the loop.
                curr_node.ChildNodes.Item(itemnumber).ParentNode.RemoveChild(curr_node.ChildNodes.Item(itemnumber))

            Next

            'Save the XML metadata for the page
            m_xmld.Save(currentPage)

            'Remove the entire stackpanel from the Wrappanel
            mainPanel.Children.Remove(button2.Parent)
            Status1.Content = "Image Removed."

            'Display callout and amount of pictures
            If mainPanel.Children.Count = 1 Then
                ' Counts the stacks left in the panel. One stack gives "Main Page (1 Image)",
                ' three give "Main Page (3 Images)", and none gives "(0 Images)".
                titleLabel.Content = currentTitle & " (" & mainPanel.Children.Count & " Image" & ")"
            Else
                titleLabel.Content = currentTitle & " (" & mainPanel.Children.Count & " Images" & ")"
            End If
        Else
            Exit Sub
        End If
    End Sub

    Public Sub SavePhoto(ByVal istrImagePath As String)

    End Sub

    'Button click which starts the Asynchronizence process
    'This disables the buttons until the webclient does its thing.
    Private Sub addButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles addButton.Click
        ' With Resume Next, any failing statement here is skipped and the remaining statements
        ' still run.
        On Error Resume Next

        ' Disabling textURL also stops the Enter-key path in textURL_KeyUp, so a second download
        ' cannot start while cln is busy.
        textURL.IsEnabled = False
        addButton.IsEnabled = False
        cancelbutton.IsEnabled = True
        Status1.Content = "Downloading image..."
        ' Each click gets a fresh GUID-based name, so a new download never overwrites another
        ' entry's cached file. The .jpg extension is fixed whatever the source format;
        ' imagecompleted re-encodes the downloaded file as JPEG.
        currentimage = Guid.NewGuid.ToString & ".jpg"

        downloadImage(textURL.Text)

    End Sub

    Private Sub objImage_DownloadCompleted(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    'Donwload image and save to the image cache folder
    'First make sure that the images folder exists under the apps directory
    Private Sub downloadImage(ByVal url As String)
        ' Builds the target path, then starts an asynchronous download. The DownloadFileCompleted
        ' handler attached in MainWindow_Loaded routes completion to imagecompleted.
        On Error GoTo errhandler
        currentfile = Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName) & "\images\" & currentimage

        ' The address given to DownloadFileAsync is taken from textURL.Text. Constructing the Uri
        ' throws on text that is not a valid absolute address, which lands in errhandler.
        cln.DownloadFileAsync(New Uri(textURL.Text), currentfile)

        Exit Sub

errhandler:
        ' Shows the error, then restores the input controls and clears the box so the user can try
        ' another address.
        MessageBox.Show(Err.Description, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        textURL.IsEnabled = True
        addButton.IsEnabled = True
        textURL.Text = ""
        cancelbutton.IsEnabled = False

    End Sub

    'Once image is finished downloading, create new stackpanel and button controls, then plug them into the wrappanel
    Private Sub imagecompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        ' This local cln hides the field of the same name. It is set from sender below.
        Dim cln As WebClient
        Dim copybutton As Button
        Dim delbutton As Button
        Dim img As Image
        Dim stackpan As StackPanel
        Dim txtbox As TextBox

        On Error GoTo errhandler

        'Stop here if the download was cancelled
        If e.Cancelled = True Then
            Status1.Content = "Image Cancelled."
            Exit Sub
        End If

        cln = DirectCast(sender, WebClient)
        stackpan = New StackPanel
        img = New Image
        copybutton = New Button
        delbutton = New Button
        txtbox = New TextBox

        'Disable the cancel button now that the image has downloaded
        cancelbutton.IsEnabled = False

        'Create thumbnail sizes depending on what is checked in the menu
        stackpan.Width = imageheight
        stackpan.Height = stackheight
        stackpan.Margin = New Thickness(5)

        img.Height = imageheight
        img.Width = imageheight

        'Handler to display the image in another window
        AddHandler img.MouseLeftButtonUp, AddressOf image_MouseLeftButtonUp

        ' textURL still holds the downloaded address because input stays disabled until the end of
        ' this method.
        txtbox.Text = textURL.Text
        txtbox.Margin = New Thickness(5)
        txtbox.Height = 25
        txtbox.IsReadOnly = True
        txtbox.IsReadOnlyCaretVisible = True
        AddHandler txtbox.MouseDoubleClick, AddressOf textall_MouseDoubleClick

        copybutton.Content = "Copy URL"
        copybutton.Height = 30
        copybutton.Margin = New Thickness(5)
        copybutton.Tag = textURL.Text.ToString
        AddHandler copybutton.Click, AddressOf Butt1_Click

        delbutton.Content = "Delete"
        delbutton.Height = 30
        delbutton.Margin = New Thickness(5)
        ' The delete button gets no Tag. Butt2_Click finds the entry from the stack's position in
        ' mainPanel instead.
        AddHandler delbutton.Click, AddressOf Butt2_Click

        'Reduce memory usage for displaying the image
        bitmap1 = New BitmapImage
        ' The whole file is read into a MemoryStream. With OnLoad, EndInit decodes it immediately,
        ' so the bitmap holds no reference to the file or the stream afterwards.
        Dim srcstream As New System.IO.FileStream(currentfile, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Using srcstream
            bitmap1.BeginInit()
            bitmap1.CacheOption = BitmapCacheOption.OnLoad
            Using br As BinaryReader = New BinaryReader(srcstream)
                bitmap1.StreamSource = New MemoryStream(br.ReadBytes(srcstream.Length))
            End Using
            bitmap1.EndInit()
            img.Source = bitmap1

            'Save as actually a jpeg (.jpg) (NOT BY DEFAULT) 
            Dim encoder As JpegBitmapEncoder = New JpegBitmapEncoder()
            ' Encodes the decoded bitmap as a single JPEG frame. The save that follows targets the
            ' path built from currentimage, which is the same file currentfile names.
            encoder.Frames.Add(BitmapFrame.Create(bitmap1))

            Using imgstream As New FileStream(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName) & "\images\" & currentimage, FileMode.Create)
                encoder.Save(imgstream)
            End Using
            srcstream.Dispose()
        End Using

        'Check for aspect ratio preferences and set accordingly
        If aspectr = True Then
            img.Stretch = Stretch.Uniform
        Else
            img.Stretch = Stretch.Fill
        End If

        ' The Tag carries the URL that image_MouseLeftButtonUp opens in the viewer.
        img.Tag = txtbox.Text

        'Stick the different controls into the main window
        stackpan.Children.Add(img)
        ' Keep the child order image, textbox, copy button, delete button. Butt2_Click reads
        ' Children(0) as the Image, and the size and aspect handlers look for Image children.
        stackpan.Children.Add(txtbox)
        stackpan.Children.Add(copybutton)
        stackpan.Children.Add(delbutton)
        ' The stack goes to the end of the panel, matching the new URL element appended to the end
        ' of the page file below.
        mainPanel.Children.Add(stackpan)

        'Display callout and amount of pictures
        If mainPanel.Children.Count = 1 Then
            titleLabel.Content = currentTitle & " (" & mainPanel.Children.Count & " Image" & ")"
        Else
            titleLabel.Content = currentTitle & " (" & mainPanel.Children.Count & " Images" & ")"
        End If

        'Add to datbase
        Dim xmlPageDocument As XmlDocument = New XmlDocument
        ' With no resolver, any external DTD or entity the page file refers to is not fetched
        ' while loading.
        xmlPageDocument.XmlResolver = Nothing
        xmlPageDocument.Load(currentPage)

        ' AppendChild on a navigator positioned at Page adds the new URL element as its last
        ' child. The element is committed only when the writer is closed, so Close must come
        ' before Save.
        Dim writer As XmlWriter = xmlPageDocument.SelectSingleNode("/Page").CreateNavigator().AppendChild()
        writer.WriteStartElement("URL")
        ' The page file records the cache file name in the File attribute and the source address
        ' as the element text. Populate, Butt2_Click, delPage_Click and exportpage_Click all read
        ' this shape.
        writer.WriteAttributeString("File", currentimage)
        writer.WriteString(textURL.Text)
        writer.WriteEndElement()

        writer.Close()
        writer = Nothing

        xmlPageDocument.Save(currentPage)

        cln.Dispose()
        Status1.Content = "Image added to page."

        'Enable the textbox, button and clear the text
        textURL.IsEnabled = True
        addButton.IsEnabled = True

        textURL.IsEnabled = True
        addButton.IsEnabled = True
        ' Clearing and focusing the box readies it for the next address. The Enter key in
        ' textURL_KeyUp can then add straight away.
        textURL.Text = ""
        textURL.Focus()
        Exit Sub

errhandler:
        ' Any error from here on, such as reading, decoding or writing the cached file, restores
        ' input and reports failure. The next attempt uses a new GUID name.
        textURL.IsEnabled = True
        addButton.IsEnabled = True
        Status1.Content = "Error adding image... Please try again."
        textURL.Text = ""
        textURL.Focus()


    End Sub

    Private Sub MainWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Applies the dark theme to both menus.
        StyleManager.SetTheme(menu1, New Expression_DarkTheme())
        StyleManager.SetTheme(menu2, New Expression_DarkTheme())

        ' Main Page is the default page until Populate loads it at the end of this method.
        currentPage = "main.xml"
        currentTitle = "Main Page"
        titleLabel.Content = "Main Page (0 Images)"
        ' Attached once, here. Every download started on cln, including cancelled ones, ends in
        ' imagecompleted.
        AddHandler cln.DownloadFileCompleted, AddressOf imagecompleted

        Me.Height = My.Settings.height
        Me.Width = My.Settings.width

        'Check to see if the Maximized toggle was enabled
        If My.Settings.maximized = True Then
            Me.WindowState = WindowState.Maximized
        Else
            Me.WindowState = WindowState.Normal
        End If

        'Check to see if topmost is checked
        If My.Settings.ontop = True Then
            stayon.IsChecked = True
            Me.Topmost = True
        Else
            stayon.IsChecked = False
            Me.Topmost = False
        End If

        'Confirmation delete - True
        confirm = My.Settings.confirm

        'Autoplay GIF - Default is False
        autoplay = My.Settings.autoplay
        ' Syncs the menu checkmarks with the stored delete-confirmation and autoplay settings.
        If confirm = True Then
            condel.IsChecked = True
        Else
            condel.IsChecked = False
        End If

        If autoplay = True Then
            playgifs.IsChecked = True
        Else
            playgifs.IsChecked = False
        End If

        ' aspectr decides the Stretch mode that Populate and imagecompleted give each new
        ' thumbnail.
        If My.Settings.aspectratio = True Then
            aspectr = True
            aspect1.IsChecked = True
        Else
            aspectr = False
            aspect1.IsChecked = False
        End If

        'Set the icon size 
        If My.Settings.smallic = True Then
            ' The three size flags are checked in the order small, medium, large, so if several
            ' are set the last one wins. For example, small and large both true ends with 300/420,
            ' while icon1 and icon3 both stay checked. If none is set, the 200/320 defaults
            ' remain.
            imageheight = 100
            stackheight = 220
            mainPanel.MinWidth = imageheight + 10
            smalli = True
            icon1.IsChecked = True
        Else
            smalli = False
            icon1.IsChecked = False
        End If

        If My.Settings.mediumic = True Then
            mediumi = True
            icon2.IsChecked = True
            imageheight = 200
            stackheight = 320
            mainPanel.MinWidth = imageheight + 10
        Else
            mediumi = False
            icon2.IsChecked = False
        End If

        If My.Settings.largeic = True Then
            largei = True
            icon3.IsChecked = True
            imageheight = 300
            stackheight = 420
            mainPanel.MinWidth = imageheight + 10
        Else
            largei = False
            icon3.IsChecked = False
        End If

        'Check to see the image folder exists, if not, create it
        If Directory.Exists(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName) & "\images") = False Then
            ' Creates the image cache folder beside the program. Every cached image path is built
            ' as that folder plus the file name.
            Directory.CreateDirectory(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName) & "\images")
        End If

        'Page files are kept beside the program, as the image cache is
        Directory.SetCurrentDirectory(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName))

        'Check if main XML exists. If not, create page
        If File.Exists("main.xml") = False Then
            ' A fresh main.xml is an empty Page root named "Main". Images are added as URL
            ' children of that root.
            Dim settings As New XmlWriterSettings
            settings.Indent = True

            ' The relative name resolves in the program folder, because the working directory was
            ' set just above.
            Dim writer As XmlWriter = XmlWriter.Create("main.xml", settings)
            With writer
                .WriteStartDocument()
                .WriteStartElement("Page")
                .WriteAttributeString("Name", "Main")
                .WriteEndElement()

                .WriteEndDocument()
                .Close()
            End With
            Status1.Content = "Page has been saved."
        End If

        'Check to see if Pages file exists
        If File.Exists("pages.xml") = False Then
            ' pages.xml lists every page as a Page element. Its Name attribute is the menu title
            ' and its text is the page's file name. It starts with only the Main Page entry.
            Dim settings As New XmlWriterSettings
            settings.Indent = True


            Dim writer As XmlWriter = XmlWriter.Create("pages.xml", settings)
            With writer
                .WriteStartDocument()

                .WriteStartElement("Pages")

                .WriteStartElement("Page")
                .WriteAttributeString("Name", "Main Page")
                .WriteString("main.xml")

                .WriteEndElement() 'End of Element
                .WriteEndElement()

                .WriteEndDocument()
                .Close()
            End With
            Status1.Content = "Page has been saved."

        End If

        ''Load the pages file
        Dim xld As New XmlDocument()
        ' Builds one menu item per child of the Pages root. Header is the page title and Tag is
        ' its file name, which RadMenuItem_Click passes on as currentPage.
        xld.Load("pages.xml")
        Dim m_nodelist As XmlNodeList = xld.SelectNodes("/Pages")
        Dim newmenu As RadMenuItem
        For Each node As XmlNode In m_nodelist

            For i As Integer = 0 To node.ChildNodes.Count - 1
                newmenu = New RadMenuItem
                newmenu.Header = node.ChildNodes.Item(i).Attributes.GetNamedItem("Name").Value.ToString
                newmenu.Tag = node.ChildNodes.Item(i).InnerText.ToString
                AddHandler newmenu.Click, AddressOf RadMenuItem_Click
                pagemenu.Items.Add(newmenu)

            Next
        Next

        'Find Main Page and set it as checked
        For i As Integer = 0 To pagemenu.Items.Count - 1

            ' Checks the item whose header is exactly "Main Page" and unchecks all others.
            Dim thismenu As RadMenuItem = CType(pagemenu.Items.GetItemAt(i), RadMenuItem)
            thismenu.IsChecked = False
            If thismenu.Header = "Main Page" Then
                thismenu.IsChecked = True
            End If

        Next
        mainPanel.MinWidth = imageheight + 10

        ' Runs after the menu is built, because Populate's checkmark loop walks pagemenu's items.
        Populate("main.xml", "Main Page")
    End Sub

    Private Sub RadMenuItem_Click(ByVal sender As Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        ' Switches to the clicked page. Tag holds its file name and Header its title, as set in
        ' MainWindow_Loaded or when the page was added.
        Dim clickedmenu As RadMenuItem = DirectCast(sender, RadMenuItem)

        currentPage = clickedmenu.Tag.ToString
        currentTitle = clickedmenu.Header.ToString

        ' Clears every checkmark so only the clicked item ends up checked.
        For i As Integer = 0 To pagemenu.Items.Count - 1

            Dim thismenu As RadMenuItem = CType(pagemenu.Items.GetItemAt(i), RadMenuItem)
            thismenu.IsChecked = False

        Next
        clickedmenu.IsChecked = True

        Populate(currentPage, currentTitle)
    End Sub

    Private Sub RadMenuItem_Click_1(ByVal sender As Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        ' In this dialog's results, ResponseText is used as the page file name and ResponseText2
        ' as the page title.
        Dim newdlg As New dialoger
        newdlg.Title = "Add New Page"

        If newdlg.ShowDialog() = True Then
            ' The name resolves against the program folder. Any existing file of that name is
            ' refused, whether or not pages.xml lists it.
            If File.Exists(newdlg.ResponseText) Then
                MessageBox.Show(newdlg.ResponseText & " already belongs to a page!", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            Dim settings As New XmlWriterSettings
            settings.Indent = True
            Dim xmlPagesDocument As XmlDocument = New XmlDocument
            xmlPagesDocument.Load("pages.xml")
            ' Appends the new Page entry at the end of the Pages root. The writer must be closed
            ' before Save for the entry to reach the document.
            Dim writer As XmlWriter = xmlPagesDocument.SelectSingleNode("/Pages").CreateNavigator().AppendChild()

            writer.WriteStartElement("Page")
            writer.WriteAttributeString("Name", newdlg.ResponseText2)
            writer.WriteString(newdlg.ResponseText)

            writer.WriteEndElement()

            writer.Close()
            writer = Nothing


            xmlPagesDocument.Save("pages.xml")

            'Create new XML with added node to store images
            Dim writer2 As XmlWriter = XmlWriter.Create(newdlg.ResponseText, settings)

            With writer2
                .WriteStartDocument()
                .WriteStartElement("Page")
                .WriteAttributeString("Name", newdlg.ResponseText2)
                .WriteEndElement()

                .WriteEndDocument()
                .Close()
            End With
            Status1.Content = newdlg.ResponseText & " has been saved."

            'Add new menu to screen
            Dim newmenu As New RadMenuItem
            newmenu.Header = newdlg.ResponseText2
            newmenu.Tag = newdlg.ResponseText
            newmenu.IsCheckable = True
            AddHandler newmenu.Click, AddressOf RadMenuItem_Click
            pagemenu.Items.Add(newmenu)

            currentTitle = newdlg.ResponseText2
            currentPage = newdlg.ResponseText

            'Find the new menu and make it checked
            For i As Integer = 0 To pagemenu.Items.Count - 1

                ' Both header and tag must match, so two pages sharing a title are told apart by
                ' their file names.
                Dim thismenu As RadMenuItem = CType(pagemenu.Items.GetItemAt(i), RadMenuItem)
                thismenu.IsChecked = False
                If thismenu.Header = currentTitle And thismenu.Tag = currentPage Then
                    thismenu.IsChecked = True
                End If

            Next

            Populate(currentPage, currentTitle)
        End If

    End Sub

    Private Sub delPage_Click(ByVal sender As System.Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        ' With Resume Next, a step that fails is skipped and the rest of the deletion still runs.
        On Error Resume Next

        'Check to see if delete confirm menu option is set to true
        Dim Result As MessageBoxResult
        ' The confirmation is asked before the main-page check, so the main page shows its error
        ' only after a Yes.
        If confirm = True Then
            Result = MessageBox.Show("Are you sure you want to delete this page?", "Confirm", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question)
        Else
            Result = MessageBoxResult.Yes
        End If
        ' main.xml cannot be deleted through this handler, so Main Page stays in pages.xml.
        If currentPage = "main.xml" Then
            MessageBox.Show("Cannot delete the main page!", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If


        If Result = MessageBoxResult.Yes Then
            'Loop through the current XML file to get image names to be deleted
            m_xmld = New XmlDocument()
            m_xmld.XmlResolver = Nothing
            ' Reads the page's URL entries to find each cached image file that belongs to the
            ' page.
            m_xmld.Load(currentPage)
            m_nodelist = m_xmld.SelectNodes("/Page")
            For Each node As XmlNode In m_nodelist
                Dim currName As String = node.Attributes.GetNamedItem("Name").Value
                curr_node = node

                For i As Integer = 0 To node.ChildNodes.Count - 1
                    Dim imagename As String
                    ' currentimage is overwritten with each entry's file name as the loop goes.
                    currentimage = node.ChildNodes.Item(i).Attributes.GetNamedItem("File").Value.ToString

                    'Delete the physical images
                    imagename = Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName).ToString & "\images\" & currentimage

                    'Check if images exists and delete if it does
                    If File.Exists(imagename) Then
                        File.Delete(imagename)
                    End If

                    Status1.Content = "Deleting cached images from page.."

                Next

            Next

            'Save the XML metadata for the page
            m_xmld.Save(currentPage)
            m_xmld = Nothing

            ''Load the pages file
            Dim xld As New XmlDocument()
            xld.Load("pages.xml")

            m_nodelist = xld.SelectNodes("/Pages")

            'Loop through the pages XML file to find and detele the references
            For Each node As XmlNode In m_nodelist

                For i As Integer = 0 To node.ChildNodes.Count - 1
                    ' Removes the pages.xml entry only when both the title and the file name
                    ' match. The loop exits right after removal because ChildNodes is live and
                    ' shrinks by one.
                    If node.ChildNodes.Item(i).Attributes.GetNamedItem("Name").Value.ToString() = currentTitle Then
                        If node.ChildNodes.Item(i).InnerText = currentPage Then
                            node.ChildNodes.Item(i).ParentNode.RemoveChild(node.ChildNodes.Item(i))
                            Exit For
                        End If
                        Status1.Content = "Deleting page file.."
                    End If

                Next
            Next
            xld.Save("pages.xml")

            'Delete the page
            Dim pagename As String = Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName).ToString & "\" & currentPage
            ' The page's own XML file is deleted from the program folder.
            If File.Exists(pagename) Then
                File.Delete(pagename)
            End If
            Status1.Content = "Deleting page from pages file.."

            ' Menu items are matched on header only, so every item showing the deleted page's
            ' title is removed.
            For i As Integer = 0 To pagemenu.Items.Count - 1

                Dim thismenu As RadMenuItem = CType(pagemenu.Items.GetItemAt(i), RadMenuItem)

                If thismenu.Header = currentTitle Then
                    pagemenu.Items.RemoveAt(i)
                End If

            Next

            ' After deletion, the main page is shown and becomes current through Populate.
            Populate("main.xml", "Main Page")
        End If

    End Sub

    'Populates the wrappanel with the controls and thumbnails 
    'Loop through the current xml file to get the image locations
    Private Sub Populate(ByVal currpage As String, ByVal currtitle As String)
        ' With Resume Next, an error in one statement skips only that statement, and the remaining
        ' entries still load.
        On Error Resume Next

        'Base Objects needed to create the main image display controls
        Dim child As Object
        Dim pagenode As Object
        Dim imageindex As Object
        Dim thisstackpanel As StackPanel

        GC.Collect()

        'Clear existing children from Wrappanel
        For Each thisstackpanel In mainPanel.Children
            For Each child In thisstackpanel.Children
                child = Nothing
            Next
        Next

        ' Clearing the panel drops every existing stack before the page is rebuilt from its file.
        mainPanel.Children.Clear()

        GC.Collect()
        ' Populate sets currentTitle and currentPage itself, so callers only pass the page they
        ' want.
        currentTitle = currtitle
        currentPage = currpage

        'Loop through the current XML file and create the thumbnail stacks
        m_xmld = New XmlDocument()
        m_xmld.XmlResolver = Nothing
        m_xmld.Load(currentPage)
        m_nodelist = m_xmld.SelectNodes("/Page")

        For Each pagenode In m_nodelist

            Dim currName As String = pagenode.Attributes.GetNamedItem("Name").Value

            curr_node = pagenode
            ' Builds one stack per URL child, in file order. Butt2_Click relies on that order.
            For imageindex = 0 To pagenode.ChildNodes.Count - 1
                ' The File attribute is the cache file name. currentimage is overwritten with it
                ' for each entry.
                currentimage = pagenode.ChildNodes.Item(imageindex).Attributes.GetNamedItem("File").Value.ToString

                Dim stackpan As StackPanel = New StackPanel
                Dim img As Image = New Image
                Dim bt1 As Button = New Button
                Dim bt2 As Button = New Button
                Dim txtbox As TextBox = New TextBox

                'Create thumbnail sizes depending on what is checked in the menu
                stackpan.Width = imageheight
                stackpan.Height = stackheight
                stackpan.Margin = New Thickness(5)

                img.Height = imageheight
                img.Width = imageheight

                'Handler to display the image in another window
                AddHandler img.MouseLeftButtonUp, AddressOf image_MouseLeftButtonUp

                ' The element text is the source address. It is shown in the textbox and copied by
                ' the Copy URL button.
                txtbox.Text = pagenode.ChildNodes.Item(imageindex).InnerText
                txtbox.Margin = New Thickness(5)
                txtbox.Height = 25
                txtbox.IsReadOnly = True
                txtbox.IsReadOnlyCaretVisible = True
                AddHandler txtbox.MouseDoubleClick, AddressOf textall_MouseDoubleClick

                bt1.Content = "Copy URL"
                bt1.Height = 30
                bt1.Margin = New Thickness(5)
                bt1.Tag = pagenode.ChildNodes.Item(imageindex).InnerText
                AddHandler bt1.Click, AddressOf Butt1_Click

                bt2.Content = "Delete"
                bt2.Height = 30
                bt2.Margin = New Thickness(5)
                ' The delete button's Tag holds the entry index. Butt2_Click locates the entry by
                ' the stack's position instead.
                bt2.Tag = imageindex
                AddHandler bt2.Click, AddressOf Butt2_Click

                'Load the images from the local image cache
                'It should speed up the load time when getting so many images on large pages since it's happening off
                'the local harddrive instead of directly from the website.
                bitmap1 = New BitmapImage
                ' A missing cache file, for example from a page imported without its images, shows
                ' defaultimage's picture instead.
                If System.IO.File.Exists(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName.ToString) & "\images\" & currentimage.ToString) Then
                    bitmap1.BeginInit()
                    ' With OnLoad, EndInit decodes the file completely and releases it, so
                    ' Butt2_Click and delPage_Click can delete it while its thumbnail is shown.
                    bitmap1.CacheOption = BitmapCacheOption.OnLoad
                    bitmap1.UriSource = New Uri(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName) & "\images\" & currentimage, UriKind.RelativeOrAbsolute)
                    bitmap1.EndInit()
                    img.Source = bitmap1
                    bitmap1 = Nothing
                Else
                    img.Source = defaultimage.Source

                End If
                
                'Check for aspect ratio
                If aspectr = True Then
                    img.Stretch = Stretch.Uniform
                Else
                    img.Stretch = Stretch.Fill
                End If

                ' The Tag keeps the URL for image_MouseLeftButtonUp.
                img.Tag = txtbox.Text
                img.ToolTip = "Click here to view image"

                'Stick the different controls into the main window
                stackpan.Children.Add(img)
                stackpan.Children.Add(txtbox)
                stackpan.Children.Add(bt1)
                stackpan.Children.Add(bt2)
                mainPanel.Children.Add(stackpan)

            Next
        Next

        bitmap1.UriSource = Nothing
        bitmap1.StreamSource = Nothing
        'Display the title of the page and the amount of images displayed
        If mainPanel.Children.Count = 1 Then
            ' Shows the count of stacks, for example "Trip (1 Image)" or "Trip (4 Images)".
            titleLabel.Content = currtitle & " (" & mainPanel.Children.Count & " Image" & ")"
        Else
            titleLabel.Content = currtitle & " (" & mainPanel.Children.Count & " Images" & ")"
        End If


        'Make sure to change the checked status on all the pages if the page is called from a different place
        m_xmld.Save(currentPage)

        Status1.Content = "Page Loaded"

        ' Unchecks every page item and checks only the one whose header and tag both match the
        ' loaded page.
        For i As Integer = 0 To pagemenu.Items.Count - 1

            Dim thismenu As RadMenuItem = CType(pagemenu.Items.GetItemAt(i), RadMenuItem)
            thismenu.IsChecked = False
            If thismenu.Header = currentTitle And thismenu.Tag = currentPage Then
                thismenu.IsChecked = True
            End If
        Next
        GC.Collect()
    End Sub

    Private Sub MainWindow_Unloaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded


    End Sub

    Private Sub playgifs_Click(ByVal sender As System.Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        ' Each of these menu toggles stores its value and saves settings at once, so a crash later
        ' does not lose the choice.
        If playgifs.IsChecked = True Then
            My.Settings.autoplay = True
            autoplay = True
        Else
            My.Settings.autoplay = False
            autoplay = False
        End If
        My.Settings.Save()
    End Sub

    Private Sub condel_Click(ByVal sender As System.Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        If condel.IsChecked = True Then
            My.Settings.confirm = True
            confirm = True
        Else
            My.Settings.confirm = False
            confirm = False
        End If
        My.Settings.Save()
    End Sub

    Private Sub stayon_Click(ByVal sender As System.Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        ' Topmost is applied immediately as well as stored, and MainWindow_Loaded reapplies it at
        ' the next start.
        If stayon.IsChecked = True Then
            My.Settings.ontop = True
            Me.Topmost = True
        Else
            My.Settings.ontop = False
            Me.Topmost = False
        End If
        My.Settings.Save()
    End Sub

    Private Sub editPage_Click(ByVal sender As System.Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        Dim newdlg As New dialoger
        Dim ctitle As String = currentTitle
        Dim cpage As String = currentPage

        ' main.xml cannot be renamed or retitled through this handler.
        If cpage = "main.xml" Then
            MessageBox.Show("Cannot edit the Main Page!", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' Prefills the dialog with the current file name without its extension and the current
        ' title. For example, "trip.xml" shows as "trip".
        newdlg.ResponseTextBox.Text = Path.GetFileNameWithoutExtension(cpage)
        newdlg.ResponseTitle.Text = ctitle
        newdlg.Title = "Edit " & ctitle
        If newdlg.ShowDialog() = True Then
            Dim filenamesource As String = Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName).ToString & "\" & cpage
            Dim filenamedest As String = Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName).ToString & "\" & newdlg.ResponseText
            ' Keeping the same file name is allowed. A different name that already exists is
            ' refused.
            If Not (filenamesource = filenamedest) And File.Exists(filenamedest) Then
                MessageBox.Show(newdlg.ResponseText & " already belongs to a page!", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            'Copy the XML file to the new page
            If File.Exists(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName) & "\" & cpage) Then

                ' Copying with overwrite and then deleting the source moves the page file. This is
                ' skipped when the name is unchanged.
                If Not (filenamesource = filenamedest) Then
                    File.Copy(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName) & "\" & cpage, Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName) & "\" & newdlg.ResponseText, True)
                    File.Delete(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName) & "\" & cpage)
                End If
            End If

            ''Load the pages file
            Dim xld As New XmlDocument()
            xld.Load("pages.xml")

            Dim m_nodelist As XmlNodeList = xld.SelectNodes("/Pages")

            For Each node As XmlNode In m_nodelist

                For i As Integer = 0 To node.ChildNodes.Count - 1
                    ' Every pages.xml entry with the old title gets the new title and file name.
                    If node.ChildNodes.Item(i).Attributes.GetNamedItem("Name").Value.ToString() = ctitle Then
                        node.ChildNodes.Item(i).Attributes.GetNamedItem("Name").Value = newdlg.ResponseText2
                        node.ChildNodes.Item(i).InnerText = newdlg.ResponseText
                    End If
                Next
            Next

            xld.Save("pages.xml")

            Status1.Content = newdlg.ResponseText & " has been saved."

            currentTitle = newdlg.ResponseText2
            currentPage = newdlg.ResponseText

            For i As Integer = 0 To pagemenu.Items.Count - 1

                Dim thismenu As RadMenuItem = CType(pagemenu.Items.GetItemAt(i), RadMenuItem)
                thismenu.IsChecked = False
                ' Menu items are matched on the old header, then given the new title and file
                ' name.
                If thismenu.Header = ctitle Then
                    thismenu.Header = currentTitle
                    thismenu.Tag = currentPage
                End If
            Next

            ' Reloads the page under its new name, which also restores its checkmark.
            Populate(currentPage, currentTitle)
        End If
    End Sub

    Private Sub cancelbutton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' CancelAsync makes the download complete with Cancelled set, and imagecompleted then
        ' reports it. Input is restored here straight away.
        cln.CancelAsync()

        textURL.Text = ""
        textURL.IsEnabled = True
        addButton.IsEnabled = True

        cancelbutton.IsEnabled = False
    End Sub

    Private Sub aspect1_Click(ByVal sender As System.Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        ' Stores the choice and restretches the thumbnails already shown. Uniform keeps the
        ' image's proportions inside the square; Fill stretches it to the square.
        If aspect1.IsChecked = True Then
            My.Settings.aspectratio = True
            My.Settings.Save()
            For Each p1 As StackPanel In mainPanel.Children
                For Each p2 In p1.Children
                    ' Image children are found by comparing the type's full name as a string.
                    If p2.GetType.ToString = "System.Windows.Controls.Image" Then
                        Dim thisimage As Image = CType(p2, Image)
                        thisimage.Stretch = Stretch.Uniform
                    End If
                Next
            Next
        Else
            My.Settings.aspectratio = False
            My.Settings.Save()

            For Each p1 As StackPanel In mainPanel.Children
                For Each p2 In p1.Children
                    If p2.GetType.ToString = "System.Windows.Controls.Image" Then
                        Dim thisimage As Image = CType(p2, Image)
                        thisimage.Stretch = Stretch.Fill
                    End If
                Next
            Next
        End If
    End Sub

    Private Sub icon1_Click(ByVal sender As System.Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        ' Small preset: 100-square thumbnails in 220-high stacks, with the panel's minimum width
        ' at 110. The preset is saved, then applied to every existing stack.
        icon1.IsChecked = True
        icon2.IsChecked = False
        icon3.IsChecked = False

        imageheight = 100
        stackheight = 220
        mainPanel.MinWidth = imageheight + 10
        My.Settings.smallic = True
        My.Settings.mediumic = False
        My.Settings.largeic = False
        My.Settings.Save()
        For Each p1 As StackPanel In mainPanel.Children
            p1.Height = stackheight
            p1.Width = imageheight
            For Each p2 In p1.Children
                If p2.GetType.ToString = "System.Windows.Controls.Image" Then
                    Dim thisimage As Image = CType(p2, Image)
                    thisimage.Height = imageheight
                    thisimage.Width = imageheight
                End If
            Next
        Next
    End Sub

    Private Sub icon2_Click(ByVal sender As System.Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        icon1.IsChecked = False
        icon2.IsChecked = True
        icon3.IsChecked = False

        ' Medium preset, 200/320 with a minimum width of 210. Same flow as icon1_Click.
        imageheight = 200
        stackheight = 320
        mainPanel.MinWidth = imageheight + 10
        My.Settings.smallic = False
        My.Settings.mediumic = True
        My.Settings.largeic = False
        My.Settings.Save()

        For Each p1 As StackPanel In mainPanel.Children
            p1.Height = stackheight
            p1.Width = imageheight
            For Each p2 In p1.Children
                If p2.GetType.ToString = "System.Windows.Controls.Image" Then
                    Dim thisimage As Image = CType(p2, Image)
                    thisimage.Height = imageheight
                    thisimage.Width = imageheight
                End If
            Next
        Next
    End Sub

    Private Sub icon3_Click(ByVal sender As System.Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        icon1.IsChecked = False
        icon2.IsChecked = False
        icon3.IsChecked = True

        ' Large preset, 300/420 with a minimum width of 310. Same flow as icon1_Click.
        imageheight = 300
        stackheight = 420
        mainPanel.MinWidth = imageheight + 10
        My.Settings.smallic = False
        My.Settings.mediumic = False
        My.Settings.largeic = True
        My.Settings.Save()

        For Each p1 As StackPanel In mainPanel.Children
            p1.Height = stackheight
            p1.Width = imageheight
            For Each p2 In p1.Children
                If p2.GetType.ToString = "System.Windows.Controls.Image" Then
                    Dim thisimage As Image = CType(p2, Image)
                    thisimage.Height = imageheight
                    thisimage.Width = imageheight
                End If
            Next
        Next
    End Sub

    Private Sub opencache_Click(ByVal sender As System.Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        On Error Resume Next
        ' Passing a folder path to Process.Start opens it in the shell. Any failure is ignored.
        Process.Start(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName).ToString & "\images\")
    End Sub

    Private Sub RadMenuItem_Click_2(ByVal sender As Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)

    End Sub

    Private Sub downloadpage_Click(ByVal sender As System.Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        ' Opens the web page in the default browser through the shell.
        Process.Start("http://www.evvevio.example/palette.aspx")

    End Sub

    ' Import Page 
    Private Sub importpage_Click(ByVal sender As System.Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        On Error GoTo errhandler
        Dim currmenu As RadMenuItem
        Dim dlg As New Microsoft.Win32.OpenFileDialog()

        ' A .cpf file is read as a zip archive. exportpage_Click writes it with the page XML and
        ' its images at the archive root.
        dlg.Filter = "CPF File | *.cpf"
        If dlg.ShowDialog() = True Then
            'Process open file dialog box results
            'Do the actual unzipping.
            Dim curtitle As String = ""
            Dim readfile As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(dlg.FileName)
            Dim curxml As String
            Using readfile
                For Each entry As Ionic.Zip.ZipEntry In readfile
                    ' The extension check is case-sensitive, so an entry named ".XML" is treated
                    ' as an image.
                    If System.IO.Path.GetExtension(entry.FileName) = ".xml" Then
                        ' An XML entry is kept only if its name resolves inside both the temp
                        ' folder and the program folder. For example, "page.xml" passes both
                        ' checks, while "..\page.xml" resolves outside temp and is skipped.
                        If Not (IsInsideFolder(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName).ToString & "\temp\", entry.FileName) AndAlso IsInsideFolder(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName).ToString & "\", entry.FileName)) Then
                            Continue For
                        End If
                        ' The page keeps the archive's file name unless that name already exists
                        ' in the program folder.
                        curxml = entry.FileName
                        'Check for duplicate page first
                        If File.Exists(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName).ToString & "\" & entry.FileName) Then
                            Dim dialog As New dialoger
                            dialog.Title = "Please Choose a Unique Filename"
                            If dialog.ShowDialog() = True Then
                                ' On a name clash, the dialog supplies both a new file name and a
                                ' new title. Cancelling stops the whole import.
                                curxml = dialog.ResponseText
                                curtitle = dialog.ResponseText2
                            Else
                                Status1.Content = "Import Page Cancelled."
                                Exit Sub
                            End If
                        End If

                        If Not Directory.Exists(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName).ToString & "\temp\") Then
                            Directory.CreateDirectory(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName).ToString & "\temp\")
                        End If

                        ' The entry is extracted to temp, copied under curxml into the program
                        ' folder, and the temp copy deleted. File.Copy does not overwrite, so an
                        ' existing target raises an error handled by errhandler.
                        entry.Extract(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName).ToString & "\temp\", Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                        File.Copy(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName).ToString & "\temp\" & entry.FileName, Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName).ToString & "\" & curxml)
                        File.Delete(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName).ToString & "\temp\" & entry.FileName)

                        'Populate the imported page so we can add the title 
                        m_xmld = New XmlDocument()
                        m_xmld.XmlResolver = Nothing
                        m_xmld.Load(curxml)
                        m_nodelist = m_xmld.SelectNodes("/Page")

                        For Each node As Object In m_nodelist
                            ' The title is read from the page's Name attribute only when no dialog
                            ' title was given. curtitle persists across entries, so a second XML
                            ' entry keeps the first one's title.
                            If curtitle = "" Then
                                curtitle = node.Attributes.GetNamedItem("Name").Value
                            End If
                        Next
                    Else
                        If Not IsInsideFolder(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName).ToString & "\images\", entry.FileName) Then
                            Continue For
                        End If
                        ' Non-XML entries are extracted into the image cache, overwriting files of
                        ' the same name, provided they resolve inside the images folder.
                        entry.Extract(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName).ToString & "\images\", Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                    End If
                Next

                'Add the Pages XML file
                Dim xmlPagesDocument As XmlDocument = New XmlDocument
                ' Registers the page in pages.xml using the last XML entry's file name and title.
                xmlPagesDocument.Load("pages.xml")
                Dim writer As XmlWriter = xmlPagesDocument.SelectSingleNode("/Pages").CreateNavigator().AppendChild()

                writer.WriteStartElement("Page")
                writer.WriteAttributeString("Name", curtitle)
                writer.WriteString(curxml)
                writer.WriteEndElement()

                writer.Close()
                writer = Nothing
                xmlPagesDocument.Save("pages.xml")

                Dim newmenu As New RadMenuItem
                newmenu.Header = curtitle
                newmenu.Tag = curxml
                newmenu.IsCheckable = True
                AddHandler newmenu.Click, AddressOf RadMenuItem_Click
                pagemenu.Items.Add(newmenu)

                currentTitle = curtitle
                currentPage = curxml

                For i As Integer = 0 To pagemenu.Items.Count - 1

                    currmenu = CType(pagemenu.Items.GetItemAt(i), RadMenuItem)
                    currmenu.IsChecked = False
                    ' Items are checked by title only.
                    If currmenu.Header = currentTitle Then
                        currmenu.IsChecked = True
                    End If

                Next

                Status1.Content = "Page Successfully Imported"
                ' Shows the imported page. Its entries find their images in the cache extracted
                ' above.
                Populate(curxml, curtitle)

            End Using

        End If
        Exit Sub

errhandler:
        ' Any error during the import shows its description. Files already extracted or copied
        ' stay in place.
        MessageBox.Show(Err.Description, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        Status1.Content = "Import Page Failed."

    End Sub

    'Checks that a relative file name resolves to a location within the given folder
    Private Function IsInsideFolder(ByVal baseFolder As String, ByVal fileName As String) As Boolean
        Try
            ' Normalizes the base folder to a full path that ends with a separator.
            Dim root As String = Path.GetFullPath(baseFolder)
            ' The trailing separator stops sibling folders from passing. For example, with base
            ' X:\app\images, the target X:\app\images2\a.jpg does not start with X:\app\images\
            ' and is rejected.
            If Not root.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                root &= Path.DirectorySeparatorChar
            End If
            ' Path.Combine returns fileName unchanged when it is rooted, so absolute names are
            ' checked against the base exactly as given.
            Dim target As String = Path.GetFullPath(Path.Combine(root, fileName))
            ' The comparison ignores case, matching the case-insensitive file paths of Windows.
            Return target.StartsWith(root, StringComparison.OrdinalIgnoreCase)
        Catch
            ' Names that GetFullPath cannot resolve, such as ones with invalid characters, count
            ' as outside the folder.
            Return False
        End Try
    End Function

    'Export Page
    Private Sub exportpage_Click(ByVal sender As System.Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        On Error Resume Next
        Dim dlg As New Microsoft.Win32.SaveFileDialog()
        dlg.Filter = "CPF File | *.cpf"
        ' The save dialog suggests the page file name without its extension.
        dlg.FileName = Path.GetFileNameWithoutExtension(currentPage)
        If dlg.ShowDialog() = True Then
            Status1.Content = "Exporting " & currentTitle & "..."

            Dim zip1 As Ionic.Zip.ZipFile = New Ionic.Zip.ZipFile()
            Using zip1

                ' The empty directory argument puts entries at the archive root, which
                ' importpage_Click expects.
                zip1.AddFile(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName).ToString & "\" & currentPage, "")
                m_xmld = New XmlDocument()
                m_xmld.XmlResolver = Nothing
                m_xmld.Load(currentPage)
                m_nodelist = m_xmld.SelectNodes("/Page")

                For Each node As Object In m_nodelist
                    Dim currName As String = node.Attributes.GetNamedItem("Name").Value
                    curr_node = node
                    For i As Integer = 0 To node.ChildNodes.Count - 1
                        currentimage = node.ChildNodes.Item(i).Attributes.GetNamedItem("File").Value.ToString
                        ' Adds each cached image named in the page file. With Resume Next, an
                        ' image missing from the cache is skipped.
                        zip1.AddFile(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName).ToString & "\images\" & currentimage, "")
                    Next

                Next

                ' Clearing the error state discards errors from adding files, so only the result
                ' of Save decides which message is shown.
                Err.Clear()
                zip1.Save(dlg.FileName)

                If Err.Number = 0 Then
                    Status1.Content = currentTitle & " exported to " & dlg.FileName
                Else
                    MessageBox.Show(Err.Description, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Status1.Content = "Export Page Failed."
                End If

            End Using

        End If

    End Sub

    Private Sub exitapp_Click(ByVal sender As System.Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        System.Windows.Application.Current.Shutdown()

    End Sub

    Private Sub faq_Click(ByVal sender As System.Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        Dim newdialog2 As New dialog2
        newdialog2.Show()

    End Sub

    Private Sub about1_Click(ByVal sender As System.Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        Dim newabout As New about
        newabout.Show()

    End Sub

    Private Sub textURL_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles textURL.KeyUp
        ' Enter in the URL box takes the same path as clicking Add.
        If e.Key = System.Windows.Input.Key.Enter Then
            addButton_Click(sender, e)
        End If
    End Sub

    Private Sub textURL_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles textURL.MouseDoubleClick
        textURL.SelectAll()
    End Sub

    Private Sub textall_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' One handler serves every thumbnail's textbox. It selects all of the clicked box's text
        ' for copying.
        Dim txtbox As TextBox = CType(sender, TextBox)
        txtbox.SelectAll()
    End Sub


    Private Sub textURL_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles textURL.TextChanged

    End Sub
End Class
