' Reads and writes objects of any type as Shift_JIS XML files through XmlSerializer. Reading
' returns Nothing when deserialization fails, while errors from opening the file still propagate.
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization

''' <summary>
''' xmlのシリアライズ・デシリアライズを行うクラス
''' </summary>
''' <remarks></remarks>
Public Class XmlSerializeUtilityClass

    ''' <summary>
    ''' The private constructor blocks instances; only the shared methods are used.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' XMLからオブジェクトにデシリアライズ
    ''' </summary>
    ''' <param name="XMLFilePath">デシリアライズするオブジェクトのパス</param>
    ''' <returns>デシリアライズしたオブジェクト</returns>
    ''' <remarks></remarks>
    Public Shared Function XMLDeserialize(Of T)(ByVal XMLFilePath As String) As T
        Dim serializer As New XmlSerializer(GetType(T))

        ' FileShare.ReadWrite lets the file be read while another handle has it open for writing;
        ' a missing file throws here, outside the Try.
        Using fileStream As FileStream = New FileStream(XMLFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using sr As New StreamReader(fileStream, Encoding.GetEncoding("shift_jis"))

                'XMLファイルから読み込み、逆シリアル化する

                Try
                    Return CType(serializer.Deserialize(sr), T)
                Catch ex As Exception
                    ' Any parse or type mismatch is swallowed and yields Nothing, the default of
                    ' T, so callers must check for it.
                    Return Nothing
                Finally
                    'ファイルを閉じる
                    sr.Close()
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' オブジェクトをXMLにシリアライズ
    ''' </summary>
    ''' <param name="XMLFilePath">シリアライズするXMLファイルのパス</param>
    ''' <param name="SettingData">シリアライズするオブジェクト</param>
    ''' <remarks></remarks>
    Public Shared Sub XMLSerialize(Of T)(ByVal XMLFilePath As String, ByVal SettingData As T)
        Dim serializer As New XmlSerializer(GetType(T))

        'StreamWriterを作成する
        Using sw As New StreamWriter(XMLFilePath, False, Encoding.GetEncoding("shift_jis"))
            ' Append is False, so an existing file is overwritten entirely; serialization errors
            ' are not caught and reach the caller.
            Try
                'シリアル化し、XMLファイルに保存する
                serializer.Serialize(sw, SettingData)

            Finally
                'ファイルを閉じる
                sw.Close()
            End Try
        End Using
    End Sub

End Class
