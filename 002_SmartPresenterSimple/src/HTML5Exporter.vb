' Turns the editor's canvas into one HTML5 page and writes it to a stream. The page holds inline
' CSS and JavaScript read from application resources, a background layer, one absolutely
' positioned element per canvas item, and fixed control overlays. WriteHTML5 writes the page in
' document order and calls WriteItems, which sends each editor child, by type, to WriteShape,
' WriteLine, WriteVideo, WriteInvisible or WriteText. Each writer gets the child's position in
' editor.Editor.Children as the index for its pelem id, data-index and SVG def names; the frame
' list script uses that same position. Local media is referenced as numbered files under media\,
' with the background sound as 0 and videos from 1, and images are either embedded as base64 or
' saved under htmlimgs beside the given directory. GetAllStarts splits a text line into runs of
' uniform formatting for WriteText.
Imports SmartPresenterSimple.SPTBox
Imports WPFControls
Imports System.Windows.Media
Imports System.Windows
Imports System.IO
Imports System.Net
Imports System.Globalization

Public Class HTML5Exporter


    ''' <summary>
    ''' Writes the page strictly top to bottom: head with inline styles and scripts, body with
    ''' background, items, overlays, then a closing script. It flushes the StreamWriter but never
    ''' closes it, so the stream stays open and belongs to the caller. StreamWriter's default
    ''' encoding is UTF-8, which matches the meta charset written below.
    ''' </summary>
    Public Shared Function WriteHTML5(ByVal editor As Editor, ByVal stream As Stream, ByVal embedImages As Boolean, ByVal currnetDir As String)
        Dim writer As New StreamWriter(stream)
        Dim nexttrans As String
        Dim count As Integer = 0

        ' Kept in a local so it can be rewritten to a relative media name; the emptiness test
        ' further down still reads editor.BackSound itself.
        Dim backsound As String = editor.BackSound

        writer.Write("<!DOCTYPE html>")
        writer.Write("<html>")
        writer.Write("<head>")
        writer.Write("<meta charset='UTF-8'>")
        writer.Write("<meta name='viewport' content='height=device-height, width=device-width, initial-scale=1.0, minimum-scale=1.0, maximum-scale=1.0, user-scalable=no, target-densitydpi=device-dpi' />")
        writer.Write("<meta name='HandheldFriendly' content='true' />")
        writer.Write("<style>")
        ' Inlined from pack resources, so the page needs no separate stylesheet file. The resource
        ' name contains a space and is passed through as written.
        writer.Write(ReadResource("Exports/HTML5/editor styles.css"))
        writer.Write("</style>")

        writer.Write("<script>")

        ' All scripts go into one script element in this fixed order. Any file that uses, at load
        ' time, a name defined by another file has to come after that file.
        writer.Write(ReadResource("Exports/HTML5/nmsp.js"))
        writer.Write(ReadResource("Exports/HTML5/Matrix.js"))
        writer.Write(ReadResource("Exports/HTML5/utility.js"))
        writer.Write(ReadResource("Exports/HTML5/m2.js"))
        writer.Write(ReadResource("Exports/HTML5/ticks.js"))
        writer.Write(ReadResource("Exports/HTML5/timer.js"))
        writer.Write(ReadResource("Exports/HTML5/vt.js"))
        writer.Write(ReadResource("Exports/HTML5/vth.js"))
        writer.Write(ReadResource("Exports/HTML5/keyboard.js"))
        writer.Write(ReadResource("Exports/HTML5/capture.js"))
        writer.Write(ReadResource("Exports/HTML5/rsz.js"))
        writer.Write(ReadResource("Exports/HTML5/transformable.js"))
        writer.Write(ReadResource("Exports/HTML5/imgs.js"))
        writer.Write(ReadResource("Exports/HTML5/frames.js"))

        ' Emits the frame list between frames.js and the later scripts, inside the same script
        ' element. Each VTransitionEffect in the animation pane whose target is an EditItem pushes
        ' that target's position in editor.Editor.Children, in panel order. For example,
        ' transitions on children 3 and then 0 give push(3); push(0);. These numbers match the
        ' pelem ids and data-index values because WriteItems numbers items the same way. A target
        ' that is not among the children gives -1 from IndexOf.
        For index = 0 To editor.APane.Panel.Children.Count - 1


            If TypeOf editor.APane.Panel.Children(index) Is VTransitionEffect Then
                Dim trans As VTransitionEffect = editor.APane.Panel.Children(index)
                If TypeOf (trans.Target) Is EditItem Then
                    ' WriteLine puts each push statement on its own line of the script.
                    writer.WriteLine("cr.frms.all.push(" & editor.Editor.Children.IndexOf(trans.Target) & ");")
                End If
            End If


        Next

        writer.Write(ReadResource("Exports/HTML5/zoomanimation.js"))
        writer.Write(ReadResource("Exports/HTML5/background.js"))
        writer.Write(ReadResource("Exports/HTML5/events/common.js"))
        writer.Write(ReadResource("Exports/HTML5/events/bodyevents.js"))
        writer.Write(ReadResource("Exports/HTML5/events/backRendererEvents.js"))
        writer.Write(ReadResource("Exports/HTML5/events/documentevents.js"))
        writer.Write(ReadResource("Exports/HTML5/events/lowerribbon.js"))
        writer.Write(ReadResource("Exports/HTML5/events/sidebarevents.js"))
        writer.Write(ReadResource("Exports/HTML5/events/hideribbonstimer.js"))
        writer.Write(ReadResource("Exports/HTML5/events/iteminput.js"))
        writer.Write("</script>")
        writer.Write("</head>")

        writer.Write("    <body id='bd'  onresize='cr.bnd.body.rsz();'>")
        writer.Write("<audio id='bga'  autoplay ")

        Try
            ' A background sound that exists as a local file is replaced by a name under media\
            ' built from count, which is 0 here, and the file's extension, so C:\music\song.mp3
            ' becomes media\0.mp3. Any other value, such as a web address, is kept unchanged.
            ' Exceptions from the file checks are swallowed, which leaves the original string in
            ' place.
            If IO.File.Exists(backsound) Then
                backsound = "media\" & count & Path.GetExtension(backsound)
            End If

        Catch ex As Exception

        End Try

        count += 1


        ' An empty BackSound writes no source element. HtmlEncode escapes apostrophes, so the path
        ' cannot end the single-quoted src attribute early.
        If Not editor.BackSound = "" Then
            writer.Write("<source src='" & WebUtility.HtmlEncode(backsound) & "' type='audio/mpeg'>")
        End If




        writer.Write(">")

        writer.Write("</audio>")
        writer.Write("<div id='bk'>")

        writer.Write("<div id='br'>")



        ' May be Nothing. In that case the gradient layer gets only its base style and the image
        ' element below stays hidden.
        Dim BVal As EditBackground = editor.CurrentBackground

        ' The style attribute opened here stays open while the color rules below are added and is
        ' closed afterward. scale(1.4,1.4) around the center makes the layer larger than its box,
        ' so its edges fall outside the visible area.
        writer.Write("<div id='grdbkg' " & "style='position: absolute;width:100%;height:100%;transform-origin:50% 50%;-o-transform-origin:50% 50%;-ms-transform-origin:50% 50%;-moz-transform-origin:50% 50%;-webkit-transform-origin:50% 50%;transform:scale(1.4,1.4);-o-transform:scale(1.4,1.4);-ms-transform:scale(1.4,1.4);-moz-transform:scale(1.4,1.4);-webkit-transform:scale(1.4,1.4);")
        If Not BVal Is Nothing Then
            ' Builds CSS rgba from 0–255 channels, with alpha divided by 255. For example, A=128
            ' gives 0.50196…. The invariant culture keeps the decimal point, because the thread
            ' culture has not been switched yet at this point.
            Dim c1 As String = "rgba(" & BVal.BackColor1.R & ", " & BVal.BackColor1.G & ", " & BVal.BackColor1.B & ", " & (BVal.BackColor1.A / 255).ToString(CultureInfo.InvariantCulture) & ")"
            Dim c2 As String = "rgba(" & BVal.BackColor2.R & ", " & BVal.BackColor2.G & ", " & BVal.BackColor2.B & ", " & (BVal.BackColor2.A / 255).ToString(CultureInfo.InvariantCulture) & ")"
            If BVal.UseRadial Then
                ' A plain background color comes first. A browser that does not understand a
                ' gradient declaration ignores it and keeps this color; one that does understand
                ' it lets the later background-image apply on top.
                writer.Write("background: " & c1 & ";")
                ' The radial gradient runs from c1 at the center to c2 at 140%, so the edge color
                ' is only partly reached inside the box.
                writer.Write("background-image: -webkit-radial-gradient(center center, circle contain, " & c1 & " 0%, " & c2 & " 140%);")
                writer.Write("background-image: -moz-radial-gradient(center center, circle contain, " & c1 & " 0%, " & c2 & " 140%);")
                writer.Write("background-image: -ms-radial-gradient(center center, circle contain, " & c1 & " 0%, " & c2 & " 140%);")
                writer.Write("background-image: -o-radial-gradient(center center, circle contain, " & c1 & " 0%, " & c2 & " 140%);")
                writer.Write("background-image: radial-gradient(center center, circle contain, " & c1 & " 0%, " & c2 & " 140%);")
            Else
                writer.Write("background: " & c1 & ";")
            End If

        End If

        writer.Write("'>")

        writer.Write("</div>")

        writer.Write("<div id='bkgrr' class='cntr'>")
        ' display is block only when an original image exists. Otherwise the img is still written,
        ' with no src, so the element with id bkg is always present.
        writer.Write("<img id='bkg' style='position:absolute;display:" & If(BVal IsNot Nothing AndAlso BVal.Image.OriginalImage IsNot Nothing, "block", "none") & ";' ")
        If BVal IsNot Nothing AndAlso BVal.Image.OriginalImage IsNot Nothing Then
            ' When embedding, the src becomes a data URI: the prefix from Utility.Base64Png
            ' followed by the base64 of the edited image. Otherwise the edited image is saved as
            ' htmlimgs\bkg.png under currnetDir and referenced by the matching relative URL.
            If embedImages Then
                writer.Write("src = '" & Utility.Base64Png() & Utility.ImageToBase64String(BVal.Image.GetEditedImage()) & "'")
            Else
                Utility.SaveImagePng(currnetDir & "\htmlimgs\bkg.png", BVal.Image.GetEditedImage)
                writer.Write("src = 'htmlimgs/bkg.png'")
            End If

        End If

        writer.Write("/>")

        writer.Write("</div>")

        ' Container for all canvas items. Items are written in child order inside it.
        writer.Write("<div id='rr' class='cntr'>")

        ' Items keep editor child order, so later children stack above earlier ones when no
        ' z-index is set. Their numbers go into CSS and SVG text, which needs a decimal point
        ' whatever the user's culture.
        Dim userCulture = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        ' Finally puts the caller's culture back even when an item writer throws, so the export
        ' does not leave the calling thread formatting numbers invariantly.
        Try
            WriteItems(editor, writer, embedImages, currnetDir)
        Finally
            System.Threading.Thread.CurrentThread.CurrentCulture = userCulture
        End Try

        ' These two closing tags end rr and then br. The overlays written next stay inside bk,
        ' which is closed after them.
        writer.Write(" </div>")
        writer.Write(" </div>")

        ' Built with XElement, so tags are balanced and attribute values are escaped. ToString
        ' gives the XML text. This side bar holds plus and minus buttons and two rotate buttons
        ' stacked 31px apart. The img elements carry only ids and no src in this markup.
        ' pointer-events:none on the inner parts lets clicks reach the button div.
        writer.Write(New XElement("div", New XAttribute("id", "sb"),
                        New XElement("div", New XAttribute("style", "background:black;border-radius: 5px;position:absolute;width:34px;height:130px;left:-40px;top:-67px;"),
                            New XElement("div", New XAttribute("id", "bplus"), New XAttribute("class", "btn centraltext"), New XAttribute("style", "position: absolute;left:2px;top:2px;width:30px;height:30px;border-radius:5px 5px 0px 0px;color:white;"),
                                New XElement("span", New XAttribute("style", "pointer-events: none;"), "+")),
                            New XElement("div", New XAttribute("id", "bminus"), New XAttribute("class", "btn centraltext"), New XAttribute("style", "position: absolute;left:2px;top:33px;width:30px;height:30px;border-radius:0px 0px 5px 5px;color:white;"),
                                New XElement("span", New XAttribute("style", "pointer-events: none;"), "-")),
                            New XElement("div", New XAttribute("id", "brr"), New XAttribute("class", "btn"), New XAttribute("style", "position: absolute;left:2px;top:66px;width:30px;height:30px;border-radius:5px 5px 0px 0px;"),
                                New XElement("div", New XAttribute("style", "pointer-events: none;position: absolute;width:0px;height:0px;left:50%;top:50%;"),
                                    New XElement("img", New XAttribute("id", "irr"), New XAttribute("style", "pointer-events: none;position: absolute;width:20px;height:20px;left:-10px;top:-10px;")))),
                            New XElement("div", New XAttribute("id", "brl"), New XAttribute("class", "btn"), New XAttribute("style", "position: absolute;left:2px;top:97px;width:30px;height:30px;border-radius:0px 0px 5px 5px;"),
                                New XElement("div", New XAttribute("style", "pointer-events: none;position: absolute;width:0px;height:0px;left:50%;top:50%;"),
                                    New XElement("img", New XAttribute("id", "irl"), New XAttribute("style", "pointer-events: none;position: absolute;width:20px;height:20px;left:-10px;top:-10px;")))))).ToString())

        ' Arrow buttons sit on both sides of a zero-size anchor at the center: one spans -80px to
        ' 0 and the other 0 to 80px, both 25px tall and starting 13px above the anchor. The lrbs
        ' group adds two more 30px buttons 35px apart.
        writer.Write(New XElement("div", New XAttribute("id", "lr"),
                        New XElement("div", New XAttribute("style", "position: absolute;left:50%;top:50%;width:0px;height:0px;"),
                            New XElement("div", New XAttribute("id", "bab"), New XAttribute("class", "btn centraltext"), New XAttribute("style", "position: absolute;left:-80px;top:-13px;width:80px;height:25px;border-radius:6px 0px 0px 6px;"),
                                New XElement("div", New XAttribute("style", "pointer-events: none;position: absolute;width:0px;height:0px;left:50%;top:50%;"),
                                    New XElement("img", New XAttribute("id", "iab"), New XAttribute("style", "pointer-events: none;position: absolute;width:16px;height:16px;left:-8px;top:-8px;")))),
                            New XElement("div", New XAttribute("id", "baf"), New XAttribute("class", "btn centraltext"), New XAttribute("style", "position: absolute;left:0px;top:-13px;width:80px;height:25px;border-radius:0px 6px 6px 0px;"),
                                New XElement("div", New XAttribute("style", "pointer-events: none;position: absolute;width:0px;height:0px;left:50%;top:50%;"),
                                    New XElement("img", New XAttribute("id", "iaf"), New XAttribute("style", "pointer-events: none;position: absolute;width:16px;height:16px;left:-8px;top:-8px;"))))),
                        New XElement("div", New XAttribute("id", "lrbs"), New XAttribute("style", "position:absolute;height:35px;width:70px;top:3px;left:0px;"),
                            New XElement("div", New XAttribute("id", "btmc"), New XAttribute("class", "btn centraltext"), New XAttribute("style", "position: absolute;left:0px;top:0px;width:30px;height:30px;border-radius:6px;"),
                                New XElement("div", New XAttribute("style", "pointer-events: none;position: absolute;width:0px;height:0px;left:50%;top:50%;"),
                                    New XElement("img", New XAttribute("id", "itm"), New XAttribute("style", "pointer-events: none;position: absolute;width:16px;height:16px;left:-8px;top:-8px;")))),
                            New XElement("div", New XAttribute("id", "bfs"), New XAttribute("class", "btn centraltext"), New XAttribute("style", "position: absolute;left:35px;top:0px;width:30px;height:30px;border-radius:6px;"),
                                New XElement("div", New XAttribute("style", "pointer-events: none;position: absolute;width:0px;height:0px;left:50%;top:50%;"),
                                    New XElement("img", New XAttribute("id", "ifs"), New XAttribute("style", "pointer-events: none;position: absolute;width:16px;height:16px;left:-8px;top:-8px;")))))).ToString())

        ' Video overlay, hidden by default. A click on the dimmed backdrop calls cr.in.it.hv(),
        ' and a click on the video calls phv(event). The empty string content makes XElement write
        ' <video ...></video> with an explicit end tag instead of a self-closing tag, which HTML
        ' needs for video. The XComment carries a markup snippet into the output as an HTML
        ' comment.
        writer.Write(New XElement("div", New XAttribute("id", "vcnt"), New XAttribute("onclick", "cr.in.it.hv();"), New XAttribute("style", "position: absolute;width:100%;height:100%;display:none;background-color: rgba(100,100,100,.5);"),
                        New XComment("                    <div id='bvdcls' class='btn centraltext' style='width:30px;height:30px;left:0px;top:0px;position:absolute;' >X</div>"),
                        New XElement("video", New XAttribute("id", "vd"), New XAttribute("onclick", "cr.in.it.phv(event);"), New XAttribute("style", "position: absolute;width:80%;height:80%;left:10%;top:10%;"), New XAttribute("controls", "controls"), "")).ToString())

        ' Clickable button with a 24px icon whose center sits 36px from its left edge.
        writer.Write(New XElement("div", New XAttribute("id", "dlg"), New XAttribute("onclick", "window.open(""http://vendor.example"");"), New XAttribute("class", "btn"), New XAttribute("style", "cursor:hand;position: absolute;width:50px;height:30px;border-radius: 0px 5px 5px 0px;"),
                        New XElement("div", New XAttribute("style", "position:absolute;width:0px;height:0px;top:50%;left:36px;"),
                            New XElement("img", New XAttribute("id", "ilg"), New XAttribute("style", "pointer-events: none;position:absolute;height:24px;width:24px;left:-12px;top:-12px;")))).ToString())


        writer.Write(" </div>")
        writer.Write("<script>")

        ' Only when a background image exists does the script get cr.bkg.sz, the background size
        ' value, and cr.bkg.imgsz, the original image's pixel size. For example, a 1920×1080
        ' original gives {w:1920, h: 1080}. Both numbers are formatted invariantly.
        If editor.CurrentBackground Is Nothing OrElse editor.CurrentBackground.Image.OriginalImage Is Nothing Then
        Else
            writer.Write("cr.bkg.sz = " & BVal._Size.ToString(CultureInfo.InvariantCulture) & ";")
            If BVal.Image.OriginalImage Is Nothing Then
                writer.Write("cr.bkg.imgsz = {w:" & 1 & ", h: " & 1 & "};")

            Else
                writer.Write("cr.bkg.imgsz = {w:" & BVal.Image.OriginalImage.Width.ToString(CultureInfo.InvariantCulture) & ", h: " & BVal.Image.OriginalImage.Height.ToString(CultureInfo.InvariantCulture) & "};")

            End If

        End If


        ' Runs last, after every element above is already in the DOM, because this script element
        ' follows all the markup.
        writer.WriteLine("cr.bnd.body.ld();")
        writer.Write("</script>")
        writer.Write("</body>")
        writer.Write("</html>")

        writer.Write(nexttrans)
        ' Pushes the buffered text into the stream. Without this, output still held in the
        ' writer's buffer would never reach the stream, since the writer is not closed.
        writer.Flush()


    End Function

    ''' <summary>
    ''' Numbers items by their position in editor.Editor.Children. The TypeOf tests run in this
    ''' order, so an item that matches more than one test is handled by the first matching branch
    ''' only. EditRect items fall into an empty branch and write nothing, and children of any other
    ''' type are skipped. videocount counts only videos and starts at 1, so the second video becomes
    ''' media\2.* and the names never collide with the background sound's media\0.
    ''' </summary>
    Public Shared Function WriteItems(ByVal editor As Editor, ByVal writer As StreamWriter, ByVal embedImages As Boolean, ByVal currentdirectory As String)
        Dim item As EditItem

        Dim videocount As Integer = 1
        For index = 0 To editor.Editor.Children.Count - 1

            item = editor.Editor.Children(index)

            If TypeOf (item) Is EditRect Then


            ElseIf TypeOf (item) Is EditShape Then

                WriteShape(editor, writer, DirectCast(item, EditShape), index, embedImages, currentdirectory)

            ElseIf TypeOf (item) Is EditInvesible Then

                WriteInvisible(editor, writer, DirectCast(item, EditInvesible), index)

            ElseIf TypeOf (item) Is EditVideo Then

                WriteVideo(editor, writer, DirectCast(item, EditVideo), index, videocount, embedImages, currentdirectory)

                videocount += 1

            ElseIf TypeOf (item) Is EditLine Then

                WriteLine(editor, writer, DirectCast(item, EditLine), index)

            ElseIf TypeOf (item) Is EditText Then

                WriteText(editor, writer, DirectCast(item, EditText), index)

            End If


        Next

    End Function
    ''' <summary>
    ''' Draws a shape as an SVG containing two filled paths. The first is the outline filled with
    ''' the item's fill. The second is the stroke, turned into an area by widening the outline with
    ''' the item's pen and merging in cap geometry, then filled with the stroke brush.
    ''' </summary>
    Public Shared Function WriteShape(ByVal editor As Editor, ByVal writer As StreamWriter, ByVal item As EditShape, ByVal index As Integer, ByVal embedImages As Boolean, ByVal currentdirectory As String)
        Dim CutGeometryStartString As String
        Dim shape As ShapeData
        Dim strokeEndGeometry As Geometry
        Dim strokeStartGeometry As Geometry
        Dim startParams As PathNode
        Dim endParams As PathNode
        Dim zoomstr As String
        Dim rotstr As String
        Dim angle As Double
        Dim endPoint As Point
        Dim startPoint As Point
        Dim brushRect As Rect
        Dim translateStr As String
        Dim rotateStr As String
        Dim scaleStr As String
        Dim Transltoststr As String

        If Not (item.SpecialShape = SpeicalShapes.None) Then
            ' Special shapes are regenerated for the item's aspect ratio; a 200×100 item passes 2.
            ' A zero height makes this Double division give Infinity or NaN.
            shape = ShapeManager.GetSpecialShape(item._SpecialShape, item.ActualWidth / item.ActualHeight)
        Else
            shape = item._ShapeData
        End If

        ' Shape coordinates are scaled by the inner size and then shifted by half the stroke
        ' outset. With width 100, height 50 and strokeout 10, the node (0,0) lands at (5,5) and
        ' (1,1) at (95,45), which leaves room for the stroke inside the SVG. Math.Max clamps the
        ' size to 0 when the stroke is wider than the item.
        Dim strokeout As Double = item.CalculateStrokeOuts
        Dim changeTransform As New TransformGroup
        changeTransform.Children.Add(New ScaleTransform(Math.Max(0, item.ActualWidth - strokeout), Math.Max(0, item.ActualHeight - strokeout)))
        changeTransform.Children.Add(New TranslateTransform(strokeout / 2, strokeout / 2))
        Dim shapeStr As String = Nothing
        Dim cutgeoStr As String = Nothing

        shapeStr = ShapeManager.GetSVGGeometryString(shape, changeTransform)
        Dim strokeGeometry As Geometry = ShapeManager.GetGeometry(shape)
        strokeGeometry.Transform = changeTransform

        ' The Transform is set before widening, so the widened outline comes out in item pixels
        ' and matches shapeStr.
        strokeGeometry = strokeGeometry.GetWidenedPathGeometry(item._Pen)

        ' For cap types other than HalfCircle and Triangle, the start cap is aimed from the first
        ' node's outgoing control point toward that node's point. If the first node is a
        ' BreakPoint and a second node exists, the second node's incoming control point is used
        ' instead. The cap is then placed at the first node's point. A path with no nodes fails on
        ' PathNodes(0).
        If Not (item._StartCap = CapType.HalfCircle OrElse item._StartCap = CapType.Triangle) Then
            startParams = shape.PathNodes(0)
            startPoint = startParams.PostPoint

            If shape.PathNodes(0).NodeType = PathNodeType.BreakPoint Then
                If shape.PathNodes.Count > 1 Then
                    startParams = shape.PathNodes(1)
                    startPoint = startParams.PrePoint

                End If


            End If

            endPoint = shape.PathNodes(0).Point

            ' Both points go through changeTransform so the angle and cap position are in the same
            ' pixel space as the widened stroke.
            startPoint = changeTransform.Transform(startPoint)
            endPoint = changeTransform.Transform(endPoint)

            angle = Math2D.GetAngle(startPoint, endPoint)

            strokeStartGeometry = CapsManager.GetCap(item._StartCap, endPoint, angle, item._Pen.Thickness, item._StartCapSize)

        End If

        ' The cap is merged into the widened stroke path so it is drawn with the stroke's fill.
        ' The cast holds because GetWidenedPathGeometry returns a PathGeometry.
        If Not strokeStartGeometry Is Nothing Then
            CType(strokeGeometry, PathGeometry).AddGeometry(strokeStartGeometry)
        End If


        ' Mirrors the start cap. The direction runs from the last node's incoming control point to
        ' its point, or from the second-to-last node's outgoing control point when the last node
        ' is a BreakPoint.
        If Not (item._EndCap = CapType.HalfCircle OrElse item._EndCap = CapType.Triangle) Then
            endParams = shape.PathNodes(shape.PathNodes.Count - 1)
            startPoint = endParams.PrePoint

            If shape.PathNodes(shape.PathNodes.Count - 1).NodeType = PathNodeType.BreakPoint Then
                If shape.PathNodes.Count > 1 Then
                    startParams = shape.PathNodes(shape.PathNodes.Count - 2)
                    startPoint = startParams.PostPoint
                End If


            End If

            endPoint = shape.PathNodes(shape.PathNodes.Count - 1).Point

            startPoint = changeTransform.Transform(startPoint)
            endPoint = changeTransform.Transform(endPoint)

            angle = Math2D.GetAngle(startPoint, endPoint)


            strokeEndGeometry = CapsManager.GetCap(item._EndCap, endPoint, angle, item._Pen.Thickness, item._EndCapSize)

        End If

        If Not strokeEndGeometry Is Nothing Then
            CType(strokeGeometry, PathGeometry).AddGeometry(strokeEndGeometry)
        End If

        ' Serializes the widened stroke together with any caps as one SVG path string.
        cutgeoStr = ShapeManager.GetSVGGeometryString(CType(strokeGeometry, PathGeometry))

        ' Uses the same inner box as changeTransform, (5,5,90,40) in the example above, so
        ' gradient or image fills line up with the drawn outline.
        brushRect = New Rect(strokeout / 2, strokeout / 2, Math.Max(0, item.ActualWidth - strokeout), Math.Max(0, item.ActualHeight - strokeout))
        Dim fillName As String = "fill" & index
        Dim fillStrings As String()
        ' The fill markup comes back as strings: element 0 goes into defs and element 1 is written
        ' after the defs. When not embedding, the overload also gets currentdirectory. fillName is
        ' both the def name and, for image fills, the clipPath id.
        If embedImages Then
            fillStrings = BrushDataHelper.GetSVGBrushString("fill", item.EditorFill, brushRect, "", False, fillName)
        Else
            fillStrings = BrushDataHelper.GetSVGBrushString("fill", item.EditorFill, brushRect, "", False, fillName, False, currentdirectory)
        End If

        Dim strokeStrings = BrushDataHelper.GetSVGBrushString("stroke", item.EditorStroke, New Rect(0, 0, item.ActualWidth, item.ActualHeight), "", False, "stroke" & index)
        ' Element 2 of the stroke strings is written after the cut path's d attribute to give it
        ' its paint.
        CutGeometryStartString = strokeStrings(2)
        ' CSS applies the rightmost function first, so the element is scaled, then rotated, then
        ' moved to Location. Scale 1.5, Rotation 30 and Location (100,20) give "
        ' translate(100px,20px) rotate(30deg) scale(1.5,1.5)". The decimal points depend on the
        ' invariant culture set by WriteHTML5.
        scaleStr = " scale(" & item.Scale & "," & item.Scale & ")"
        rotateStr = " rotate(" & (item.Rotation) & "deg)"
        translateStr = " translate(" & (item.Location.X) & "px," & (item.Location.Y) & "px)"
        Transltoststr = translateStr & rotateStr & scaleStr

        ' Prefixed copies come first and the unprefixed transform last, so a browser that knows
        ' the standard property applies it.
        zoomstr = "-webkit-transform:" & Transltoststr & ";"
        zoomstr = zoomstr & "-moz-transform:" & Transltoststr & ";"
        zoomstr = zoomstr & "-ms-transform:" & Transltoststr & ";"
        zoomstr = zoomstr & "-o-transform:" & Transltoststr & ";"
        zoomstr = zoomstr & "transform:" & Transltoststr & ";"

        ' The data attributes repeat the index, position, scale and rotation as plain numbers that
        ' scripts can read back; data-type tells the item kinds apart.
        rotstr = " data-index='" & index & "' data-type='shape' data-x='" & item.Location.X & "' data-y='" & item.Location.Y & "' data-s='" & item.Scale & "' data-r='" & item.Rotation & "' "

        Dim customClkAttributes As String = " onclick='cr.in.it.clk(this,1);' ondblclick='cr.in.it.clk(this,2);' "

        ' Size is given both in CSS and as SVG attributes. The pelem id plus index is unique
        ' because each child has its own position.
        writer.Write("<svg " & customClkAttributes & rotstr & " id='pelem" & index & "' style=' height:" & item.ActualHeight & "px;width:" & item.ActualWidth & "px;position:absolute;" & zoomstr & "' height='" & item.ActualHeight & "' width='" & item.ActualWidth & "'>")
        writer.Write("<defs>")

        writer.Write(fillStrings(0))
        writer.Write(strokeStrings(0))
        writer.Write("</defs>")

        ' For image fills the outline goes into a clipPath named fillName, and fillStrings(1) is
        ' written as its own element. For other fills, fillStrings(1) is appended to the outline
        ' path's attributes.
        If TypeOf (item.EditorFill) Is ImageBrushData Then
            writer.Write("<clipPath id='" & fillName & "'>")
            writer.Write("<path d='" & shapeStr & "'/>")
            writer.Write("</clipPath>")
            writer.Write(fillStrings(1))
        Else
            writer.Write("<path d='" & shapeStr & "'" & fillStrings(1) & "'/>")
        End If


        ' The stroke path is written after the fill, so it draws on top of it.
        writer.Write("<path d='" & cutgeoStr & "'" & CutGeometryStartString & "'/>")
        writer.WriteLine("</svg>")

    End Function
    ''' <summary>
    ''' Draws a line item as one SVG path. The points are widened by the pen into an area, and any
    ''' caps are merged into it. There is no separate fill.
    ''' </summary>
    Public Shared Function WriteLine(ByVal editor As Editor, ByVal writer As StreamWriter, ByVal item As EditLine, ByVal index As Integer)
        Dim angle As Double
        Dim endPoint As Point
        Dim startPoint As Point
        Dim strokeEndGeometry As Geometry
        Dim scaleStr As String
        Dim rotateStr As String
        Dim translateStr As String
        Dim strokeStartGeometry As Geometry
        Dim zoomstr As String
        Dim strokeGeom As String
        Dim rotstr As String
        Dim Transltoststr As String

        Dim strokecorrectedGeometry As Geometry
        Dim strokeout As Double = item.CalculateStrokeOuts
        Dim changeTransform As New TransformGroup
        changeTransform.Children.Add(New ScaleTransform(Math.Max(0, item.ActualWidth - strokeout), Math.Max(0, item.ActualHeight - strokeout)))
        changeTransform.Children.Add(New TranslateTransform(strokeout / 2, strokeout / 2))
        Dim shapeStr As String = ""
        Dim points As Windows.Point()
        strokecorrectedGeometry = Nothing
        points = item.GetPoints(changeTransform)
        strokecorrectedGeometry = item.GetGeometry(points)
        strokecorrectedGeometry.Transform = changeTransform
        strokecorrectedGeometry = strokecorrectedGeometry.GetWidenedPathGeometry(item._Pen)


        ' For cap types other than HalfCircle and Triangle, the start cap sits at the first point,
        ' aimed by the angle from the second point to the first. The cap points go through
        ' changeTransform just as the geometry's Transform does, so caps land on the ends of the
        ' widened line.
        If Not (item._StartCap = CapType.HalfCircle OrElse item._StartCap = CapType.Triangle) Then
            startPoint = points(0)
            endPoint = points(1)

            endPoint = changeTransform.Transform(endPoint)
            startPoint = changeTransform.Transform(startPoint)

            angle = Math2D.GetAngle(endPoint, startPoint)
            strokeStartGeometry = CapsManager.GetCap(item._StartCap, startPoint, angle, item._Pen.Thickness, item._StartCapSize)
        End If

        If (Not strokeStartGeometry Is Nothing) Then CType(strokecorrectedGeometry, PathGeometry).AddGeometry(strokeStartGeometry)

        If Not (item._EndCap = CapType.HalfCircle OrElse item._EndCap = CapType.Triangle) Then


            ' The end cap uses the last two points, so the line needs at least two points.
            startPoint = points(points.Count - 2)
            endPoint = points(points.Count - 1)
            startPoint = changeTransform.Transform(startPoint)
            endPoint = changeTransform.Transform(endPoint)
            angle = Math2D.GetAngle(startPoint, endPoint)

            strokeEndGeometry = CapsManager.GetCap(item._EndCap, endPoint, angle, item._Pen.Thickness, item._EndCapSize)
        End If

        If (Not strokeEndGeometry Is Nothing) Then CType(strokecorrectedGeometry, PathGeometry).AddGeometry(strokeEndGeometry)

        shapeStr = ShapeManager.GetSVGGeometryString(CType(strokecorrectedGeometry, PathGeometry))
        ' The "line" brush kind is used here. Element 2 is written after the path's d attribute to
        ' give it its paint.
        Dim strokestrings = BrushDataHelper.GetSVGBrushString("line", item.EditorStroke, New Rect(0, 0, item.ActualWidth, item.ActualHeight), "", False, "stroke" & index)

        strokeGeom = strokestrings(2)

        scaleStr = " scale(" & item.Scale & "," & item.Scale & ")"
        rotateStr = " rotate(" & (item.Rotation) & "deg)"
        translateStr = " translate(" & (item.Location.X) & "px," & (item.Location.Y) & "px)"
        Transltoststr = translateStr & rotateStr & scaleStr

        zoomstr = "-webkit-transform:" & Transltoststr & ";"
        zoomstr = zoomstr & "-moz-transform:" & Transltoststr & ";"
        zoomstr = zoomstr & "-ms-transform:" & Transltoststr & ";"
        zoomstr = zoomstr & "-o-transform:" & Transltoststr & ";"
        zoomstr = zoomstr & "transform:" & Transltoststr & ";"

        rotstr = " data-index='" & index & "' data-type='line' data-x='" & item.Location.X & "' data-y='" & item.Location.Y & "' data-s='" & item.Scale & "' data-r='" & item.Rotation & "' "

        Dim customClkAttributes As String = " onclick='cr.in.it.clk(this,1);' ondblclick='cr.in.it.clk(this,2);' "

        ' pointer-events:none leaves the svg element itself out of hit testing, although it still
        ' carries the same click attributes as the other item types.
        writer.Write("<svg " & rotstr & customClkAttributes & " id='pelem" & index & "' style='pointer-events:none;position:absolute;" & zoomstr & "' height='" & item.ActualHeight & "' width='" & item.ActualWidth & "'>")
        writer.Write("<defs>")

        writer.WriteLine(strokestrings(0))
        writer.Write("</defs>")

        writer.Write("<path d='" & shapeStr & "'" & strokeGeom & "'/>")

        writer.Write("</svg>")

    End Function
    ''' <summary>
    ''' Draws a video item as an SVG rectangle. The poster image from _VideoImage is used as an
    ''' image fill clipped to the rectangle, and a transparent path carrying the stroke is drawn on
    ''' top. The playable file is named only in data-src. mindex is the video's running number from
    ''' WriteItems.
    ''' </summary>
    Public Shared Function WriteVideo(ByVal editor As Editor, ByVal writer As StreamWriter, ByVal item As EditVideo, ByVal index As Integer, ByVal mindex As Integer, ByVal embedImages As Boolean, ByVal currentdirectory As String)
        Dim shape As ShapeData = ShapeManager.GetRect
        Dim stringargs As String()
        Dim startargs As String()
        Dim zoomstr As String
        Dim rotstr As String
        Dim uri As String
        Dim Transltoststr As String
        Dim brushRect As Rect
        Dim translateStr As String
        Dim rotateStr As String
        Dim scaleStr As String

        Dim strokeout As Double = item.CalculateStrokeOuts
        Dim changeTransform As New TransformGroup
        changeTransform.Children.Add(New ScaleTransform(Math.Max(0, item.ActualWidth - strokeout), Math.Max(0, item.ActualHeight - strokeout)))
        changeTransform.Children.Add(New TranslateTransform(strokeout / 2, strokeout / 2))
        Dim shapeStr As String = Nothing
        Dim cutgeoStr As String = Nothing

        ' The standard rectangle is scaled into the inner box exactly as in WriteShape, so the
        ' clip and the stroke follow the item's size minus the stroke outset.
        shapeStr = ShapeManager.GetSVGGeometryString(shape, changeTransform)
        brushRect = New Rect(strokeout / 2, strokeout / 2, Math.Max(0, item.ActualWidth - strokeout), Math.Max(0, item.ActualHeight - strokeout))

        Dim fillName As String = "fill" & index
        If embedImages Then
            startargs = BrushDataHelper.GetSVGBrushString("fill", New ImageBrushData(item._VideoImage), brushRect, "", False, fillName, True, "")
        Else
            startargs = BrushDataHelper.GetSVGBrushString("fill", New ImageBrushData(item._VideoImage), brushRect, "", False, fillName, False, currentdirectory)
        End If

        stringargs = BrushDataHelper.GetSVGBrushString("stroke", item.EditorStroke, New Rect(0, 0, item.ActualWidth, item.ActualHeight), "", False, "stroke" & index)
        scaleStr = " scale(" & item.Scale & "," & item.Scale & ")"
        rotateStr = " rotate(" & (item.Rotation) & "deg)"
        translateStr = " translate(" & (item.Location.X) & "px," & (item.Location.Y) & "px)"
        Transltoststr = translateStr & rotateStr & scaleStr

        zoomstr = "-webkit-transform:" & Transltoststr & ";"
        zoomstr = zoomstr & "-moz-transform:" & Transltoststr & ";"
        zoomstr = zoomstr & "-ms-transform:" & Transltoststr & ";"
        zoomstr = zoomstr & "-o-transform:" & Transltoststr & ";"
        zoomstr = zoomstr & "transform:" & Transltoststr & ";"

        uri = item.Uri

        Try
            ' A local file is renamed by its video number and extension, so the second video at
            ' D:\clip.mp4 becomes media\2.mp4. Other values are kept, and exceptions from the file
            ' checks leave the original string. HtmlEncode keeps the value inside the
            ' single-quoted attribute.
            If IO.File.Exists(uri) Then
                uri = "media\" & mindex & Path.GetExtension(uri)
            End If

        Catch ex As Exception

        End Try
        rotstr = " data-src='" & WebUtility.HtmlEncode(uri) & "' data-index='" & index & "' data-type='video' data-x='" & item.Location.X & "' data-y='" & item.Location.Y & "' data-s='" & item.Scale & "' data-r='" & item.Rotation & "' "

        Dim customClkAttributes As String = " onclick='cr.in.it.clk(this,1);' ondblclick='cr.in.it.clk(this,2);' "

        writer.Write("<svg " & rotstr & customClkAttributes & " id='pelem" & index & "' style='position:absolute;" & zoomstr & "' height='" & item.ActualHeight & "' width='" & item.ActualWidth & "'>")
        writer.Write("<defs>")

        writer.Write(startargs(0))
        writer.Write(stringargs(0))
        writer.Write("</defs>")

        writer.Write("<clipPath id='" & fillName & "'>")
        writer.Write("<path d='" & shapeStr & "'/>")
        writer.Write("</clipPath>")
        writer.Write(startargs(1))
        ' fill-opacity 0 keeps the rectangle's interior clear so the poster underneath shows
        ' through. The stroke width is the pen thickness in user units.
        writer.Write("<path d='" & shapeStr & "'" & "fill='#000000' fill-opacity='0'" & stringargs(1) & "stroke-width='" & item._Pen.Thickness & "''/>")
        writer.Write("</svg>")
    End Function
    ''' <summary>
    ''' Writes an empty div with the item's size, position, rotation and scale, so scripts can
    ''' locate it by pelem id and data attributes. Because of pointer-events:none it does not catch
    ''' clicks itself.
    ''' </summary>
    Public Shared Function WriteInvisible(ByVal editor As Editor, ByVal writer As StreamWriter, ByVal item As EditInvesible, ByVal index As Integer)
        Dim rotstr As String
        Dim zoomstr As String

        Dim scaleStr = " scale(" & item.Scale & "," & item.Scale & ")"
        Dim rotateStr = " rotate(" & (item.Rotation) & "deg)"
        Dim translateStr = " translate(" & (item.Location.X) & "px," & (item.Location.Y) & "px)"
        Dim Transltoststr As String = translateStr & rotateStr & scaleStr


        zoomstr = "-webkit-transform:" & Transltoststr & ";"
        zoomstr = zoomstr & "-moz-transform:" & Transltoststr & ";"
        zoomstr = zoomstr & "-ms-transform:" & Transltoststr & ";"
        zoomstr = zoomstr & "-o-transform:" & Transltoststr & ";"
        zoomstr = zoomstr & "transform:" & Transltoststr & ";"


        rotstr = " data-index='" & index & "' data-type='invisible' data-x='" & item.Location.X & "' data-y='" & item.Location.Y & "' data-s='" & item.Scale & "' data-r='" & item.Rotation & "' "

        Dim customClkAttributes As String = " onclick='cr.in.it.clk(this,1);' ondblclick='cr.in.it.clk(this,2);' "

        writer.Write("<div " & customClkAttributes & rotstr & " id='pelem" & index & "' style='position:absolute;pointer-events:none;" & zoomstr & " height:" & item.ActualHeight & "px;width:" & item.ActualWidth & "px;'>")

        writer.Write("</div>")
    End Function
    ''' <summary>
    ''' Writes a text item as a div with the item's width and background color. Each line becomes
    ''' its own ul/li pair, and each formatting run becomes nested b/i/u tags around a font element.
    ''' Heights come from the content, since no height is written.
    ''' </summary>
    Public Shared Function WriteText(ByVal editor As Editor, ByVal writer As StreamWriter, ByVal item As EditText, ByVal index As Integer)
        Dim zoomstr As String
        Dim rotstr As String
        Dim bckColor As Windows.Media.Color
        Dim texts As String
        Dim scaleStr As String
        Dim rotateStr As String
        Dim translateStr As String
        Dim txtcnt As DocumentData
        Dim alignment As TextAlignment

        Dim Transltoststr As String

        scaleStr = " scale(" & item.Scale & "," & item.Scale & ")"
        rotateStr = " rotate(" & (item.Rotation) & "deg)"
        translateStr = " translate(" & (item.Location.X) & "px," & (item.Location.Y) & "px)"
        Transltoststr = translateStr & rotateStr & scaleStr

        zoomstr = "-webkit-transform:" & Transltoststr & ";"
        zoomstr = zoomstr & "-moz-transform:" & Transltoststr & ";"
        zoomstr = zoomstr & "-ms-transform:" & Transltoststr & ";"
        zoomstr = zoomstr & "-o-transform:" & Transltoststr & ";"
        zoomstr = zoomstr & "transform:" & Transltoststr & ";"


        bckColor = item.BackColor

        rotstr = " data-index='" & index & "' data-type='text' data-x='" & item.Location.X & "' data-y='" & item.Location.Y & "' data-s='" & item.Scale & "' data-r='" & item.Rotation & "' "

        Dim customClkAttributes As String = " onclick='cr.in.it.clk(this,1);' ondblclick='cr.in.it.clk(this,2);' "

        ' The alpha divided by 255 prints with a decimal point only because WriteItems runs under
        ' the invariant culture set by WriteHTML5.
        writer.Write("<div " & rotstr & customClkAttributes & " id='pelem" & index & "' style='position:absolute;width:" & item.ActualWidth & "px;background-color:rgba(" & bckColor.R & "," & bckColor.G & "," & bckColor.B & "," & (bckColor.A / 255) & ");" & zoomstr & "'>")

        txtcnt = item.RTB.GetData
        ' 40 pixels per indent level. Indent 1.5 gives a 60px margin, and CInt rounds half values
        ' to the nearest even integer.
        Dim count As Integer = 40


        For i = 0 To txtcnt.Lines.Count - 1


            Dim pro As LineProperties = txtcnt.Lines(i).Properties
            ' The li font size is the line's start format size, replaced by the size of its first
            ' formatting when the line has any.
            Dim fntsz As Double = txtcnt.Lines(i).Format.StartFormat.Size
            If txtcnt.Lines(i).Format.Count > 0 Then fntsz = txtcnt.Lines(i).Format.GetFormatting(0).Size
            alignment = pro.Alignment


            ' For right-to-left lines Left and Right are swapped before being written, so the CSS
            ' side is the opposite of the stored one. Center and Justify pass through unchanged.
            If pro.IsRightToLeft AndAlso alignment = TextAlignment.Left Then
                alignment = TextAlignment.Right
            ElseIf pro.IsRightToLeft AndAlso alignment = TextAlignment.Right Then
                alignment = TextAlignment.Left
            End If


            ' Non-list lines drop the ul padding. List lines keep the browser's default padding,
            ' which leaves room for the disc bullet.
            writer.Write("<ul dir='" & If(pro.IsRightToLeft, "rtl", "ltr") & "'  style='" & If(Not pro.IsListItem, "padding:0px;", "") & "margin:0px;'>")
            ' The lowercased enum name gives left, right, center or justify, all valid CSS values.
            ' The margin is placed on the right for right-aligned text and on the left otherwise;
            ' CSS property names ignore case, so "Left" works.
            writer.Write("<li  style='text-align:" & alignment.ToString.ToLower & ";font-size:" & fntsz & "px;list-style-type:" & If(pro.IsListItem, "disc", "none") & ";margin-" & If(alignment = TextAlignment.Right, "right", "Left") & ":" & CInt(count * pro.Indent) & "px;'>")

            Dim ftng As SPTBox.TextFormatting = txtcnt.Lines(i).Format
            Dim indexes As List(Of Integer) = GetAllStarts(ftng)
            ' indexes holds sorted, unique run boundaries from 0 to the line length, so each
            ' neighboring pair is one run. [0,3,7] gives the runs 0–3 and 3–7, which is why the
            ' loop stops at Count-2. Each property's value is looked up from the range that
            ' contains the run's start.
            For j = 0 To indexes.Count - 2
                Dim bld As Boolean = ftng.Bold.Ranges(ftng.Bold.GetRangeIndexAtIndex(indexes(j))).Value
                Dim itlc As Boolean = ftng.Italic.Ranges(ftng.Italic.GetRangeIndexAtIndex(indexes(j))).Value
                Dim undln As Boolean = ftng.UnderLine.Ranges(ftng.UnderLine.GetRangeIndexAtIndex(indexes(j))).Value
                Dim familystr As String = ftng.Family.Ranges(ftng.Family.GetRangeIndexAtIndex(indexes(j))).Value
                Dim Sizes As Double = ftng.Size.Ranges(ftng.Size.GetRangeIndexAtIndex(indexes(j))).Value

                Dim viccolors As Color
                ' Only solid-color foregrounds are handled; any other brush type fails this cast.
                viccolors = CType(ftng.Foreground.Ranges(ftng.Foreground.GetRangeIndexAtIndex(indexes(j))).Value, SolidColorBrush).Color

                Dim line As LineData = txtcnt.Lines(i)
                ' Needs the text to be at least as long as the last boundary, which is the
                ' formatting's Count.
                texts = line.Text.Substring(indexes(j), indexes(j + 1) - indexes(j))

                ' Tags open in the order b, i, u and close in reverse, so they nest correctly
                ' around the font element.
                If bld Then writer.Write("<b>")
                If itlc Then writer.Write("<i>")
                If undln Then writer.Write("<u>")
                Dim familyAttr As String = WebUtility.HtmlEncode(familystr)
                ' The color is written as #RRGGBB through ByteToHex, and its alpha becomes CSS
                ' opacity; A=255 gives 1. The family name is encoded once and used in both
                ' attributes.
                writer.Write("<font face='" & familyAttr & "' style='font-family:" & familyAttr & ";font-size:" & Sizes & "px;opacity:" & viccolors.A / 255 & ";' color='#" & Utility.ByteToHex(viccolors.R) & Utility.ByteToHex(viccolors.G) & Utility.ByteToHex(viccolors.B) & "' '>")

                ' Encoding makes characters such as <, & and quotes display literally instead of
                ' being read as markup.
                writer.Write(WebUtility.HtmlEncode(texts))

                writer.Write("</font>")
                If undln Then writer.Write("</u>")
                If itlc Then writer.Write("</i>")
                If bld Then writer.Write("</b>")


            Next

            writer.Write("</li>")
            writer.Write("</ul>")
        Next

        writer.Write("</div>")
    End Function
    ''' <summary>
    ''' Each of the six property range lists covers the line in consecutive pieces, so a running sum
    ''' of lengths gives the end offset of each piece. All these ends, together with 0 and ft.Count,
    ''' are merged, sorted and deduplicated. For example, Bold lengths [3,4] and Size [7] with Count
    ''' 7 give 0,3,7,7,7,… and then 0,3,7.
    ''' </summary>
    Friend Shared Function GetAllStarts(ByVal ft As SPTBox.TextFormatting) As List(Of Integer)
        Dim result As New List(Of Integer)
        result.Add(0)
        Dim lst As Integer = 0

        For i = 0 To ft.Bold.Ranges.Count - 1
            result.Add(CInt(ft.Bold.Ranges(i).Length + lst))
            lst += CInt(ft.Bold.Ranges(i).Length)
        Next

        lst = 0
        For i = 0 To ft.Italic.Ranges.Count - 1
            result.Add(CInt(ft.Italic.Ranges(i).Length + lst))
            lst += CInt(ft.Italic.Ranges(i).Length)
        Next

        lst = 0
        For i = 0 To ft.UnderLine.Ranges.Count - 1
            result.Add(CInt(ft.UnderLine.Ranges(i).Length + lst))
            lst += CInt(ft.UnderLine.Ranges(i).Length)
        Next

        lst = 0
        For i = 0 To ft.Family.Ranges.Count - 1
            result.Add(CInt(ft.Family.Ranges(i).Length + lst))
            lst += CInt(ft.Family.Ranges(i).Length)
        Next

        lst = 0
        For i = 0 To ft.Foreground.Ranges.Count - 1
            result.Add(CInt(ft.Foreground.Ranges(i).Length + lst))
            lst += CInt(ft.Foreground.Ranges(i).Length)
        Next

        lst = 0
        For i = 0 To ft.Size.Ranges.Count - 1
            result.Add(CInt(ft.Size.Ranges(i).Length + lst))
            lst += CInt(ft.Size.Ranges(i).Length)
        Next

        ' Adding the total length makes the last run reach the end of the line even when the lists
        ' are empty; in that case the result is [0, Count].
        result.Add(ft.Count)
        result.Sort()

        ' Sorting first puts equal values next to each other. The loop walks backward so RemoveAt
        ' never shifts an entry it has not checked yet.
        For i = result.Count - 1 To 1 Step -1
            If result(i) = result(i - 1) Then result.RemoveAt(i)
        Next


        Return result
    End Function
    ''' <summary>
    ''' Reads a text resource compiled into the application through a pack URI rooted at the
    ''' application. StreamReader uses a byte order mark if there is one and otherwise reads the
    ''' text as UTF-8.
    ''' </summary>
    Public Shared Function ReadResource(ByVal resource As String) As String
        Dim resourceStream As Stream = Application.GetResourceStream(New Uri("pack://application:,,,/" & resource, UriKind.Absolute)).Stream
        Dim resourceReader As New StreamReader(resourceStream)
        ReadResource = resourceReader.ReadToEnd()
        resourceReader.Close()
        resourceStream.Close()
    End Function
    ''' <summary>
    ''' The buffer is sized from the stream Length; VB array bounds are upper bounds, hence Length -
    ''' 1. An empty resource gives New Byte(-1), which is an empty array. The bytes are taken with a
    ''' single Read call.
    ''' </summary>
    Public Shared Function ReadResourceBytes(ByVal resource As String) As Byte()
        Dim resourceStream As Stream = Application.GetResourceStream(New Uri("pack://application:,,,/" & resource, UriKind.Absolute)).Stream
        ReadResourceBytes = New Byte(CInt(resourceStream.Length - 1)) {}
        resourceStream.Read(ReadResourceBytes, 0, ReadResourceBytes.Length)
        resourceStream.Close()
    End Function

    ''' <summary>
    ''' Same as ReadResourceBytes, but for files deployed as application content, which are opened
    ''' with GetContentStream instead of GetResourceStream.
    ''' </summary>
    Public Shared Function ReadContentBytes(ByVal resource As String) As Byte()
        Dim resourceStream As Stream = Application.GetContentStream(New Uri("pack://application:,,,/" & resource, UriKind.Absolute)).Stream
        ReadContentBytes = New Byte(CInt(resourceStream.Length - 1)) {}
        resourceStream.Read(ReadContentBytes, 0, ReadContentBytes.Length)
        resourceStream.Close()
    End Function

    Public Shared Function ReadEmbededResourceBytes(ByVal resource As String) As Byte()
        ' Manifest resource names carry the root namespace as a prefix, so the caller passes only
        ' the part after it.
        Dim fulresource As String = "SmartPresenterSimple." & resource
        ' GetManifestResourceStream returns Nothing for an unknown name, and reading Length then
        ' throws NullReferenceException.
        Dim resourceStream As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(fulresource)
        Dim result As Byte()

        ReadEmbededResourceBytes = New Byte(CInt(resourceStream.Length - 1)) {}
        result = New Byte(CInt(resourceStream.Length - 1)) {}
        resourceStream.Read(result, 0, result.Length)
        resourceStream.Close()

        Return result
    End Function
End Class
