' Reads a music catalogue from an XML file and writes HTML and list fragments for it directly into
' the response. Page_Load must run before any writer routine, because it fills musicList and
' musicCount, which the other routines read. writeBlocks renders one linked card per entry using
' getMusicInfo and shortString. writeIDS and writeLayout emit comma-separated sequences sized by
' the same count.
Imports System.Xml

Partial Class streaming_a_Default
    Inherits System.Web.UI.Page
    Dim musicInfo As XmlDocument = New XmlDocument
    Dim musicList As XmlElement
    Dim musicCount As Integer
    Dim blockString As String
    Dim release As String
    Dim composer As String
    Dim desc As String
    Dim path As String
    Dim cdName As String
    Dim callString As String
    Dim now As Integer
    Dim writeString As String
    Dim coverimg As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        musicInfo.Load(Me.Page.MapPath("/config/music.xml"))
        musicList = musicInfo.SelectSingleNode("MusicList")
        musicCount = musicList.SelectNodes("music").Count
    End Sub

    Protected Sub writeBlocks()
        Dim i As Integer
        For i = 0 To musicCount - 1
            release = getMusicInfo(i, "release")
            composer = getMusicInfo(i, "composer")
            desc = getMusicInfo(i, "desc")
            path = getMusicInfo(i, "path")
            cdName = getMusicInfo(i, "title")
            ' Backslashes become forward slashes so that the stored cover name forms a usable URL
            ' path.
            coverimg = getMusicInfo(i, "cover").Replace("\", "/")
            ' The link carries the entry's zero-based position, the same index getMusicInfo uses.
            callString = "play.aspx?playlist=" & i
            blockString = "<div class=""item"">" + vbCrLf
            blockString = blockString + "<div class=""item-overlay gd animated fadeInUp wrapper bg-info"">" + vbCrLf
            blockString = blockString + "<p class=""text-white"">" + release + "</p>" + vbCrLf
            blockString = blockString + "<div class=""center text-center m-t-n""><a href=""" + callString + """ target=""_blank""><i class=""icon-control-play i-2x""></i></a></div></div>" + vbCrLf
            blockString = blockString + "<div class=""bottom gd bg-info wrapper"">" + vbCrLf
            blockString = blockString + "<div class=""m-t m-b""><a href=""" + callString + """ target=""_blank"" class=""b-b b-info h4 text-u-c text-lt font-bold"">" + cdName + "</a></div>" + vbCrLf
            blockString = blockString + "<p class=""hidden-xs"">" + shortString(desc) + "</p></div>" + vbCrLf
            blockString = blockString + "<a href=""" + callString + """ target=""_blank""><img src=""../../access_res_music/" + path.Replace("\", "/") + "/" + coverimg + """ alt="""" class=""img-full""></a></div>" + vbCrLf
            Response.Write(blockString)
        Next
    End Sub

    Protected Sub writeIDS()
        Dim i As Integer
        For i = 0 To musicCount - 1
            ' Ids are one-based. With three entries this writes 1,2,3 with no trailing comma.
            Response.Write((i + 1) & IIf(i = musicCount - 1, "", ","))
        Next
    End Sub

    ''' <summary>
    ''' Writes one dot per entry, in quoted groups of up to layout dots. With five entries and
    ''' layout 2, the loop gives "..","..","." without its final quote, and the check after the loop
    ''' closes that short last group.
    ''' </summary>
    Protected Sub writeLayout(ByVal layout As Integer)
        Dim i As Integer
        writeString = ""
        now = 0
        For i = 0 To musicCount - 1
            If now = 0 Then
                writeString = writeString + """"
            End If
            now = now + 1
            writeString = writeString + "."
            If now = layout Then
                writeString = writeString & ("""" & IIf(i = musicCount - 1, "", ","))
                now = 0
            End If
        Next
        If (musicCount Mod layout) <> 0 Then
            writeString = writeString + """"
        End If
        Response.Write(writeString)
    End Sub

    Private Function getMusicInfo(ByVal id As Integer, ByVal keyName As String) As String
        ' Each call reselects every music element and picks one by position. If the entry has no
        ' child named keyName, SelectSingleNode returns Nothing and reading InnerText throws.
        getMusicInfo = musicList.SelectNodes("music").Item(id).SelectSingleNode(keyName).InnerText
    End Function

    Private Function shortString(ByVal ori As String) As String
        ' Text over 25 characters keeps its first 25 characters and gains " ...". Shorter text is
        ' returned unchanged.
        If Len(ori) > 25 Then
            shortString = Mid(ori, 1, 25) + " ..."
        Else
            shortString = ori
        End If
    End Function

End Class
