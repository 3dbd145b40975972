Imports System.Collections.ObjectModel
Imports System.Data.OleDb
Imports System.Xml

''' <summary>
''' Fields here are initialized once, in the order written, when the module is first used, so a
''' derived value must come after the values it reads. strНадписьОбОрганизации uses appVersion, the
''' two connection strings use nameBD, and the folder and log paths use appPath. Reassigning
''' appVersion, nameBD or appPath later leaves those derived strings unchanged. appPath is a copy
''' of the current directory taken at that first use, so changing the current directory afterwards
''' does not move the paths. The JET string puts the file name in quotes and the ACE string does
''' not. listDictQuer and listDictName match by position: the query at each index reads the table
''' named at the same index, so add, remove or reorder entries in both lists together.
''' </summary>
Module Settings
#Region "Глобальные переменные приложения"
    ''' <summary>
    ''' Заголовок окна
    ''' </summary>
    Public appTitle As String = "АРМ Реестр недобросовестных лесопользователей"

    ''' <summary>
    ''' версия приложения
    ''' </summary>
    Public appVersion As String = "1.1"

    ''' <summary>
    ''' Строка комментариев для заголовка 
    ''' </summary>
    Public strComment As String = "Реестр недобросовестных арендаторов лесных участков и покупателей лесных насаждений "

    ''' <summary>
    ''' Строка ID для базового ПО
    ''' </summary>
    Public appCodeBD As String = "64"

    ''' <summary>
    ''' Надпись о полной версии программы
    ''' </summary>
    Public strНадписьОбОрганизации As String = String.Format("© Организация-пример, 2017 (версия {0}) {1}Инф. поддержка (000) 000 00 01{1}Тех. поддержка:  (000) 000 00 02", appVersion, vbNewLine)

    ''' <summary>
    ''' Название файла базы данных
    ''' </summary>
    Public nameBD As String = "data.dat"

    ''' <summary>
    ''' название xml файла истории
    ''' </summary>
    Public xNameFile As String = "history.xml"

    ''' <summary>
    ''' Строка подключения к БД ACE
    ''' </summary>
    Public conStrACE As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0}; "

    ''' <summary>
    ''' Строка подключения к БД JET
    ''' </summary>
    Public conStrJET As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source='{0}';"


    ''' <summary>
    ''' Строка подключения (вариант ACE от Offis 2007) к БД 
    ''' </summary>
    Public connectionStringACE As String = String.Format(conStrACE, nameBD)

    ''' <summary>
    ''' Строка подключения (вариант JET)к БД 
    ''' </summary>
    Public connectionStringJET As String = String.Format(conStrJET, nameBD)

    ''' <summary>
    ''' Строка подключения к БД
    ''' </summary>
    Public connectionString_ As String

    ''' <summary>
    ''' Путь к приложению 
    ''' </summary>
    Public appPath As String = Environment.CurrentDirectory

    ''' <summary>
    ''' Путь результирующих файлов сканов
    ''' </summary>
    Public pathСканы As String = appPath & "\Документы"

    ''' <summary>
    ''' Путь к данным для передачи в ЕГАИС
    ''' </summary>
    Public pathДанныеДляПересылки As String = appPath & "\ДанныеДляПересылки"

    ''' <summary>
    ''' Файл результатов необработанных записей
    ''' </summary>
    Public fileProtocolErrors As String = appPath & "\Ошибки.txt"

    ''' <summary>
    ''' Файл результатов загрузки данных
    ''' </summary>
    Public fileProtocolLoad As String = appPath & "\ПротоколЗагрузки.txt"

    ''' <summary>
    ''' Экземпляр подключения для записи в БД 
    ''' </summary>
    Public connect As OleDbConnection

    ''' <summary>
    ''' Список таблиц (основных) присутствующих в БД
    ''' </summary>
    Public listTablesMain As New List(Of String) From {"РеестрЛесопользователей", "Арендодатели", "Договоры", "ВидыИспользования", "Прекращения", "Суды", "Документы", "Расторжения"}

    ''' <summary>
    ''' Список запросов для словарных таблиц
    ''' </summary>
    Public listDictQuer As New List(Of String) From
        {"SELECT КодВида, Наименование FROM _СловарьВидовИспользования;",
        "SELECT КодВидПраваПользования, ВидПраваПользования FROM _СловарьВидПраваПользования;",
        "SELECT КодСубъектаРФ, НаименованиеСубъектаРФ, НаименованиеКраткоеОИВ, НаименованиеПолноеОИВ FROM _СловарьСубъектовРФ ORDER BY НаименованиеСубъектаРФ;",
        "SELECT КодОснованияПрекращения, Наименование FROM _СловарьОснованияПрекращения;",
        "SELECT КодАрендодателя, Название FROM АрендаторыВбд"}

    ''' <summary>
    ''' Список словарных таблиц присутствующих в БД
    ''' </summary>
    Public listDictName As New List(Of String) From {"_СловарьВидовИспользования", "_СловарьВидПраваПользования", "_СловарьСубъектовРФ", "_СловарьОснованияПрекращения", "АрендаторыВбд"}

    ''' <summary>
    ''' Набор табличных данных
    ''' </summary>
    Public ds As New DataSet

    ''' <summary>
    ''' Объект xml дока
    ''' </summary>
    Public xDoc As XmlDocument

    ''' <summary>
    ''' Список истории 
    ''' </summary>
    Public __History As ObservableCollection(Of History)


    ''' <summary>
    ''' Код года для записи
    ''' </summary>
    Public __codeYear__ As String = String.Empty

    ''' <summary>
    ''' Код субъекта РФ
    ''' </summary>
    Public __codeSubj__ As String = String.Empty

    ''' <summary>
    ''' Название субъекта 
    ''' </summary>
    Public __nameSubj__ As String = String.Empty

    ''' <summary>
    ''' Дата файла для архива
    ''' </summary>
    Public __dateFileToZip__ As Date? = Nothing

#Region "Шаблон Эксель"
    ''' <summary>
    ''' Название файла шаблона экселя с реестром
    ''' </summary>
    Public Shablon_Reestr As String = "Реестр_шаблон.xlsx"

    ''' <summary>
    ''' параметер удаления субъектов без договоров
    ''' </summary>
    Public __paramDeleteOwnerWithoutContracts__ As Boolean = False


    ''' <summary>
    ''' параметер - открыть файл после загрузки (True)
    ''' </summary>
    Public __paramOpenExcelFileImport__ As Boolean = True

    ''' <summary>
    ''' Обычный  переменная приложения Excell
    ''' </summary>
    Public myWB = New Object

    ''' <summary>
    ''' Обычная переменная для вставки объекта TableObject
    ''' </summary>
    Public myWS = New Object

#End Region

#End Region

End Module
