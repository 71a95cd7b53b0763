Imports System.Threading, System.ComponentModel, System.Drawing.Drawing2D, Microsoft.VisualBasic
Public NotInheritable Class SettingsInit
    Private Shared options As New Dictionary(Of String, String)
    Private Shared SettingsFile As String = Settings.mcpath & "settings.ini"
    ''' <summary>
    ''' Загрузка настроек из файла
    ''' </summary>
    ''' <param name="filename">Имя файла, или Nothing для файла по умолчанию</param>
    Public Shared Function LoadSettings(Optional ByVal filename$ = Nothing) As Boolean
        LoadDefaultOptions()
        Return _loadSettings(If(filename Is Nothing, SettingsFile, filename))
    End Function
    ''' <summary>
    ''' Загрузка настроек
    ''' </summary>
    ''' <param name="fileName">Файл настроек</param>
    Private Shared Function _loadSettings(ByVal fileName$) As Boolean
        If Not IO.File.Exists(fileName) Then Return False
        Dim Reader As New FileIO.TextFieldParser(fileName)
        With Reader
            Dim currentRow As String()
            .CommentTokens = New String() {"###"}
            .Delimiters = New String() {"="}
            .TrimWhiteSpace = True
            While Not .EndOfData
                currentRow = .ReadFields()
                If (currentRow.GetUpperBound(0) > 0) Then
                    Add(currentRow(0), currentRow(1))
                End If
            End While
            .Close()
        End With
        Return True
    End Function
    ''' <summary>
    ''' Установка настроек по умолчанию
    ''' </summary>
    Private Shared Sub LoadDefaultOptions()
        Add("dltheme", "0")

        Add("javapath", "")
        Add("memory", "1024")
        Add("server", "0")
    End Sub
    ''' <summary>
    ''' Добавление новой настройки
    ''' </summary>
    ''' <param name="key">Ключ имя настройки</param>
    ''' <param name="value">Значение настройки</param>
    ''' <param name="overwrite">Перезаписать, если уже существует?</param>
    ''' <returns>Удалось ли сохранить настройку?</returns>
    Private Shared Function Add(ByVal key$, ByVal value$, Optional ByVal overwrite As Boolean = True) As Boolean
        Dim keylower$ = key.ToLower
        If overwrite Then
            If options.ContainsKey(keylower) Then options.Remove(keylower)
            options.Add(keylower, value)
            Return True
        Else
            If options.ContainsKey(keylower) Then
                Return False
            Else
                options.Add(keylower, value)
                Return True
            End If
        End If
    End Function
    ''' <summary>
    ''' Установка значения настройки
    ''' </summary>
    ''' <param name="key">Ключ имя настройки</param>
    ''' <param name="value">Значение настройки</param>
    Public Shared Sub [Set](ByVal key$, ByVal value$)
        Add(key, value)
        Save()
    End Sub
    ''' <summary>
    ''' Получение значение настройки
    ''' </summary>
    ''' <param name="key">Ключ имя настройки</param>
    ''' <returns>Значение настройки</returns>
    Public Shared Function [Get](ByVal key$) As String
        If options.ContainsKey(key.ToLower) Then
            Return options(key.ToLower)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Сохранение настроек
    ''' </summary>
    ''' <param name="file">Файл настроек, или Nothing - файл по умолчанию</param>
    Public Shared Sub Save(Optional ByVal [file] As String = Nothing)
        If [file] Is Nothing Then
            _writeSettings(SettingsFile)
        Else
            _writeSettings([file])
        End If
    End Sub
    ''' <summary>
    ''' Сохранение настроек в файл
    ''' </summary>
    ''' <param name="fileName">Файл настроек</param>
    ''' <returns>Удалось ли сохранить файл настроек</returns>
    Private Shared Function _writeSettings(fileName$) As Boolean
        Try
            Dim settingText$ = ""
            For Each pair As KeyValuePair(Of String, String) In options
                settingText &= pair.Key & "=" & pair.Value & vbNewLine
            Next
            System.IO.File.WriteAllText(fileName, settingText)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
