' Reads and rewrites XML application configuration files in place through XmlDocument. It handles
' either the add entries of the appSettings section or keyed child elements of any section
' directly under the configuration root. Each public method loads the whole file and walks the
' children of one section. The write methods then save the document back to the same path, so
' every call is a separate load and nothing is kept between calls. When no path is given,
' GetConfigFilePath supplies the entry assembly's own config file, and every failure is rethrown
' as a new Exception whose message names the file and whose inner exception keeps the cause.
Imports System.Configuration
Imports System.Reflection
Imports System.Xml

''' <summary>
'''  コンフィグファイル共通処理
''' </summary>
Public Class ConfigUtil

    ''' <summary>
    ''' 指定されたファイルパスのアプリケーション設定ファイルの
    ''' Appkey要素のvalue属性値を変更する
    ''' </summary>
    ''' <param name="Key">アプリキー名(key)</param>
    ''' <param name="Value">設定値(value)</param>
    ''' <param name="FilePath">コンフィグファイル名(フルパス)</param>
    Public Shared Sub SetAppSettingsProperty(ByVal Key As String, ByVal Value As String, _
        Optional ByVal FilePath As String = "")

        Dim elem As XmlNode
        Dim Doc As XmlDocument
        Dim newElem As XmlElement
        Dim newKey As XmlAttribute
        Dim newValue As XmlAttribute

        Dim Found As Boolean

        Try
            ' An empty FilePath means the running program's own config file. Because the path is
            ' resolved here, the resolved path is also the one named in the failure message.
            If FilePath = "" Then
                FilePath = GetConfigFilePath()
            End If
            Doc = New XmlDocument()
            Doc.Load(FilePath)

            Found = False
            ' Item returns the first child element with the given name, so both configuration and
            ' appSettings must already exist. If either is missing there is nothing to iterate,
            ' the loop throws, and the error surfaces as the wrapped update failure.
            For Each elem In Doc.Item("configuration").Item("appSettings")
                ' Children that are not add elements, such as comments, are passed over. Each add
                ' element that is reached is expected to carry both key and value attributes.
                If elem.Name = "add" AndAlso _
                    elem.Attributes.GetNamedItem("key").Value = Key Then

                    elem.Attributes.GetNamedItem("value").Value = Value
                    ' The loop does not stop at the first match, so if several add entries share
                    ' the key, each of them receives the new value.
                    Found = True
                End If
            Next elem

            ' When the key is absent, a new add element with a key attribute followed by a value
            ' attribute is appended as the last child of appSettings.
            If Not Found Then
                '追加
                newElem = Doc.CreateElement("add")
                newKey = Doc.CreateAttribute("key")
                newKey.Value = Key
                newValue = Doc.CreateAttribute("value")
                newValue.Value = Value

                newElem.Attributes.Append(newKey)
                newElem.Attributes.Append(newValue)
                Doc.Item("configuration").Item("appSettings").AppendChild(newElem)

            End If
            ' The save runs on both the update path and the append path. Until this line the file
            ' on disk is unchanged, so an exception raised earlier leaves the file as it was.
            Doc.Save(FilePath)
        Catch ex As Exception
            Throw New Exception(FilePath & "の更新に失敗しました。", ex)
        End Try

    End Sub

    ''' <summary>
    ''' 指定されたファイルパスのアプリケーション設定ファイルの
    ''' Appkey要素のvalue属性値を参照する
    ''' </summary>
    ''' <param name="Key">アプリキー名(key)</param>
    ''' <param name="FilePath">コンフィグファイル名(フルパス)</param>
    Public Shared Function GetAppSettingsProperty(ByVal Key As String, _
        Optional ByVal FilePath As String = "") As String

        Try
            If FilePath = "" Then
                FilePath = GetConfigFilePath()
            End If

            Dim Doc As XmlDocument = New XmlDocument()
            Dim elem As XmlNode
            Doc.Load(FilePath)

            Dim Found As Boolean = False
            ' Unlike the setter, this returns at the first matching add element, so with duplicate
            ' keys the earliest one in the file wins.
            For Each elem In Doc.Item("configuration").Item("appSettings")
                If elem.Name = "add" AndAlso _
                    elem.Attributes.GetNamedItem("key").Value = Key Then

                    Return elem.Attributes.GetNamedItem("value").Value
                End If
            Next elem

            ' A missing key gives an empty string, the same result as a key whose value is empty,
            ' so callers cannot tell the two apart from the return value.
            Return ""
        Catch ex As Exception
            Throw New Exception(FilePath & "の参照に失敗しました。", ex)
        End Try
    End Function
    ''' <summary>
    '''  指定されたファイルパスのコンフィグファイルのElementを設定する形になります。
    ''' </summary>
    ''' <param name="ParentElementName">Element名（先にこのElement名の子の形になっているElement名が存在するかチェックします）</param>
    ''' <param name="ElementName">Element名（ParentElementNameの子のElement名になります）</param>
    ''' <param name="KeyAttributeName">キーの属性名</param>
    ''' <param name="KeyAttributeValue">キーの属性値</param>
    ''' <param name="SetAttributeNames">設定するAttribute名</param>
    ''' <param name="SetAttributeValues">設定するAttribute値</param>
    ''' <param name="FilePath">ファイル名</param>
    Public Shared Sub SetConfigElement(ByVal ParentElementName As String, _
                                       ByVal ElementName As String, _
                                       ByVal KeyAttributeName As String, _
                                       ByVal KeyAttributeValue As String, _
                                       ByVal SetAttributeNames() As String, _
                                       ByVal SetAttributeValues() As String, _
                                       Optional ByVal FilePath As String = "")
        Dim elem As XmlNode
        Dim Doc As XmlDocument
        Dim i As Integer
        Try
            ' The two arrays are paired by index, so SetAttributeValues(i) is written to
            ' SetAttributeNames(i). This check runs before the default path is resolved, so when
            ' FilePath was omitted the wrapped message begins with an empty path.
            If SetAttributeNames.Length <> SetAttributeValues.Length Then
                Throw New Exception("属性名と属性値の数が一致しません。")
            End If
            If FilePath = "" Then
                FilePath = GetConfigFilePath()
            End If

            Doc = New XmlDocument()

            Doc.Load(FilePath)

            Dim Found As Boolean = False

            ' Only the first element named ParentElementName directly under configuration is used.
            ' When none exists, an empty one is created and the search is skipped, which leaves
            ' Found False so the child is added below.
            If IsNothing(Doc.Item("configuration").Item(ParentElementName)) Then
                '親の要素が無い場合
                '親の要素を作成
                Dim newParentElem As XmlElement = Doc.CreateElement(ParentElementName)
                Doc.Item("configuration").AppendChild(newParentElem)

            Else
                '親要素が有る場合
                '子の要素を参照
                For Each elem In Doc.Item("configuration").Item(ParentElementName)
                    ' A child matches only if it has the element name and a key attribute equal to
                    ' KeyAttributeValue. Children without the key attribute are passed over
                    ' instead of causing an error.
                    If elem.Name = ElementName AndAlso _
                        Not IsNothing(elem.Attributes.GetNamedItem(KeyAttributeName)) AndAlso _
                        elem.Attributes.GetNamedItem(KeyAttributeName).Value = KeyAttributeValue Then

                        Dim newAttr As XmlAttribute
                        ' Attributes that already exist are overwritten and missing ones are
                        ' appended, so attributes not named in SetAttributeNames keep their
                        ' current values.
                        For i = 0 To SetAttributeNames.Length - 1
                            If Not IsNothing(elem.Attributes.GetNamedItem(SetAttributeNames(i))) Then
                                elem.Attributes.GetNamedItem(SetAttributeNames(i)).Value = SetAttributeValues(i)
                            Else
                                newAttr = Doc.CreateAttribute(SetAttributeNames(i))
                                newAttr.Value = SetAttributeValues(i)
                                elem.Attributes.Append(newAttr)
                            End If
                        Next
                        ' The outer loop carries on after a match, so every matching child under
                        ' the section is updated, not only the first.
                        Found = True
                    End If
                Next elem
            End If

            ' A new child gets the key attribute first, then the set attributes in array order.
            ' For example, with key name id, key value A and SetAttributeNames {"path"}, the
            ' result is an element with attributes id then path.
            If Not Found Then
                '追加
                Dim newElem As XmlElement = Doc.CreateElement(ElementName)
                Dim newAttr As XmlAttribute

                newAttr = Doc.CreateAttribute(KeyAttributeName)
                newAttr.Value = KeyAttributeValue
                newElem.Attributes.Append(newAttr)

                For i = 0 To SetAttributeNames.Length - 1
                    newAttr = Doc.CreateAttribute(SetAttributeNames(i))
                    newAttr.Value = SetAttributeValues(i)
                    newElem.Attributes.Append(newAttr)
                Next

                ' This lookup also finds a parent created above, because that parent was appended
                ' to the document before the search.
                Doc.Item("configuration").Item(ParentElementName).AppendChild(newElem)

            End If
            ' The document is written back whether an existing child was changed or a new one was
            ' added, including a parent section that was just created.
            Doc.Save(FilePath)

        Catch ex As Exception
            Throw New Exception(FilePath & "の更新に失敗しました。", ex)
        End Try
    End Sub

    ''' <summary>
    ''' 指定されたファイルパスのコンフィグファイルのElementを参照する形になります。
    ''' </summary>
    ''' <param name="ParentElementName">Element名(ElementNameの先祖となるElement名)</param>
    ''' <param name="ElementName">Element名(ParentElementNameの子孫となるElement名)</param>
    ''' <param name="KeyAttributeName">キー属性名</param>
    ''' <param name="KeyAttributeValue">キー属性値</param>
    ''' <param name="GetAttributeName">取得するAttribute名</param>
    ''' <param name="FilePath">ファイル名</param>
    ''' <returns>取得出来たらその値。取得出来なかったら空文字。</returns>
    Public Shared Function GetConfigElement(ByVal ParentElementName As String, _
                                            ByVal ElementName As String, _
                                            ByVal KeyAttributeName As String, _
                                            ByVal KeyAttributeValue As String, _
                                            ByVal GetAttributeName As String, _
                                            Optional ByVal FilePath As String = "") As String
        Try
            If FilePath = "" Then
                FilePath = GetConfigFilePath()
            End If

            Dim elem As XmlNode
            Dim Doc As XmlDocument = New XmlDocument()

            Doc.Load(FilePath)

            ' A missing parent section returns an empty string instead of throwing. This differs
            ' from the appSettings reader, which needs its section to exist.
            If IsNothing(Doc.Item("configuration").Item(ParentElementName)) Then
                Return ""
            End If

            ' Only direct children of the first matching section are examined. The first child
            ' that matches decides the result, even when it lacks GetAttributeName.
            For Each elem In Doc.Item("configuration").Item(ParentElementName)
                If elem.Name = ElementName AndAlso _
                    Not IsNothing(elem.Attributes.GetNamedItem(KeyAttributeName)) AndAlso _
                    elem.Attributes.GetNamedItem(KeyAttributeName).Value = KeyAttributeValue Then

                    If Not IsNothing(elem.Attributes.GetNamedItem(GetAttributeName)) Then
                        Return elem.Attributes.GetNamedItem(GetAttributeName).Value
                    Else
                        Return ""
                    End If
                End If
            Next elem

            ' An empty string comes back alike for no matching child, a missing attribute or an
            ' attribute whose value is empty.
            Return ""
        Catch ex As Exception
            Throw New Exception(FilePath & "の参照に失敗しました。", ex)
        End Try
    End Function

    ''' <summary>
    ''' アプリケーション設定ファイルのパスを返す
    ''' </summary>
    Private Shared Function GetConfigFilePath() As String
        ' For an entry assembly at C:\App\Tool.exe this yields C:\App\Tool.exe.config, the file
        ' name the framework reads as that program's application configuration.
        Return [Assembly].GetEntryAssembly().Location & ".config"
    End Function
End Class
