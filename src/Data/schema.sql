-- The tables of data.dat (MS Access), run through OleDb by make-data.ps1 a statement at a time.
-- Every table and column is one that the program's SQL names. The key of Договоры is the one the
-- import merges on, and its child tables repeat it. Договоры and its child tables refer to their
-- owner and lessor, cascading updates and deletes: an import that replaces the data empties the
-- owners and lessors, and a merge's new lessor codes in the imported file move its contracts.
CREATE TABLE Вход (КодСубъектаРФ TEXT(2), Год TEXT(4), ДатаСозданияТранспорт DATETIME);
CREATE TABLE Версия (Версия TEXT(20), КодБазы TEXT(10));
CREATE TABLE Шаблоны (Название TEXT(255) CONSTRAINT PK_Шаблоны PRIMARY KEY, Файл LONGBINARY);
CREATE TABLE ТоргИлиДоговор (Тип TEXT(1) CONSTRAINT PK_ТоргИлиДоговор PRIMARY KEY, Наименование TEXT(50));
CREATE TABLE [_СловарьСубъектовРФ] (КодСубъектаРФ TEXT(2) CONSTRAINT PK_СловарьСубъектовРФ PRIMARY KEY,
    НаименованиеСубъектаРФ TEXT(255), НаименованиеКраткоеОИВ TEXT(255), НаименованиеПолноеОИВ TEXT(255));
CREATE TABLE [_СловарьВидовИспользования] (КодВида TEXT(2) CONSTRAINT PK_СловарьВидовИспользования PRIMARY KEY, Наименование TEXT(255));
CREATE TABLE [_СловарьВидПраваПользования] (КодВидПраваПользования TEXT(2) CONSTRAINT PK_СловарьВидПраваПользования PRIMARY KEY,
    ВидПраваПользования TEXT(255));
CREATE TABLE [_СловарьОснованияПрекращения] (КодОснованияПрекращения TEXT(2) CONSTRAINT PK_СловарьОснованияПрекращения PRIMARY KEY,
    Наименование TEXT(255));
CREATE TABLE Арендодатели (КодАрендодателя INTEGER CONSTRAINT PK_Арендодатели PRIMARY KEY, КодСубъекта TEXT(2), Название TEXT(255));
CREATE TABLE РеестрЛесопользователей (ИНН TEXT(12) CONSTRAINT PK_РеестрЛесопользователей PRIMARY KEY,
    Наименование TEXT(255), Адрес TEXT(255), Должник TEXT(255), ДатаВклФайл DATETIME);
CREATE TABLE Договоры (ИНН TEXT(12), КодАрендодателя INTEGER, КодСубъектаРФ TEXT(2), КодВидПраваПользования TEXT(2),
    ДатаДоговора DATETIME, НомерДоговора TEXT(255), ДоговорИлиТорг TEXT(1), ТоргиСостоялись BIT,
    ПереченьВидовИспользования MEMO, ПереченьПрекращений MEMO, НомерПриказа TEXT(255), ДатаПриказа DATETIME,
    ДатаРасторжения DATETIME, Адрес TEXT(255), ПредпринятыеМеры MEMO, Причины MEMO, Примечание MEMO,
    НазваниеФилиала TEXT(255), АдресФилиала TEXT(255), ДатаСоздания DATETIME, ДатаРедактирования DATETIME,
    ДатаУдаления DATETIME, ДатаВклФайл DATETIME,
    CONSTRAINT PK_Договоры PRIMARY KEY (ИНН, КодАрендодателя, КодСубъектаРФ, КодВидПраваПользования, ДатаДоговора, НомерДоговора, ДоговорИлиТорг, ТоргиСостоялись),
    CONSTRAINT FK_Договоры_ИНН FOREIGN KEY (ИНН) REFERENCES РеестрЛесопользователей (ИНН) ON UPDATE CASCADE ON DELETE CASCADE,
    CONSTRAINT FK_Договоры_Арендодатели FOREIGN KEY (КодАрендодателя) REFERENCES Арендодатели (КодАрендодателя) ON UPDATE CASCADE ON DELETE CASCADE);
CREATE TABLE ВидыИспользования (ИНН TEXT(12), КодАрендодателя INTEGER, КодСубъектаРФ TEXT(2), КодВидПраваПользования TEXT(2),
    ДатаДоговора DATETIME, НомерДоговора TEXT(255), ДоговорИлиТорг TEXT(1), ТоргиСостоялись BIT, КодВида TEXT(2),
    CONSTRAINT PK_ВидыИспользования PRIMARY KEY (ИНН, КодАрендодателя, КодСубъектаРФ, КодВидПраваПользования, ДатаДоговора, НомерДоговора, ДоговорИлиТорг, ТоргиСостоялись, КодВида),
    CONSTRAINT FK_ВидыИспользования_ИНН FOREIGN KEY (ИНН) REFERENCES РеестрЛесопользователей (ИНН) ON UPDATE CASCADE ON DELETE CASCADE,
    CONSTRAINT FK_ВидыИспользования_Арендодатели FOREIGN KEY (КодАрендодателя) REFERENCES Арендодатели (КодАрендодателя) ON UPDATE CASCADE ON DELETE CASCADE);
CREATE TABLE Прекращения (ИНН TEXT(12), КодАрендодателя INTEGER, КодСубъектаРФ TEXT(2), КодВидПраваПользования TEXT(2),
    ДатаДоговора DATETIME, НомерДоговора TEXT(255), ДоговорИлиТорг TEXT(1), ТоргиСостоялись BIT, КодОснованияПрекращения TEXT(2),
    CONSTRAINT PK_Прекращения PRIMARY KEY (ИНН, КодАрендодателя, КодСубъектаРФ, КодВидПраваПользования, ДатаДоговора, НомерДоговора, ДоговорИлиТорг, ТоргиСостоялись, КодОснованияПрекращения),
    CONSTRAINT FK_Прекращения_ИНН FOREIGN KEY (ИНН) REFERENCES РеестрЛесопользователей (ИНН) ON UPDATE CASCADE ON DELETE CASCADE,
    CONSTRAINT FK_Прекращения_Арендодатели FOREIGN KEY (КодАрендодателя) REFERENCES Арендодатели (КодАрендодателя) ON UPDATE CASCADE ON DELETE CASCADE);
CREATE TABLE Суды (ИНН TEXT(12), КодАрендодателя INTEGER, КодСубъектаРФ TEXT(2), КодВидПраваПользования TEXT(2),
    ДатаДоговора DATETIME, НомерДоговора TEXT(255), ДоговорИлиТорг TEXT(1), ТоргиСостоялись BIT,
    НомерСудРешения TEXT(255), ДатаСудРешения DATETIME, НаименованиеСуда TEXT(255), Примечание MEMO, ДатаВклФайл DATETIME,
    CONSTRAINT PK_Суды PRIMARY KEY (ИНН, КодАрендодателя, КодСубъектаРФ, КодВидПраваПользования, ДатаДоговора, НомерДоговора, ДоговорИлиТорг, ТоргиСостоялись, НомерСудРешения, ДатаСудРешения),
    CONSTRAINT FK_Суды_ИНН FOREIGN KEY (ИНН) REFERENCES РеестрЛесопользователей (ИНН) ON UPDATE CASCADE ON DELETE CASCADE,
    CONSTRAINT FK_Суды_Арендодатели FOREIGN KEY (КодАрендодателя) REFERENCES Арендодатели (КодАрендодателя) ON UPDATE CASCADE ON DELETE CASCADE);
CREATE TABLE Документы (ИНН TEXT(12), КодАрендодателя INTEGER, КодСубъектаРФ TEXT(2), КодВидПраваПользования TEXT(2),
    ДатаДоговора DATETIME, НомерДоговора TEXT(255), ДоговорИлиТорг TEXT(1), ТоргиСостоялись BIT,
    Название TEXT(255), ДатаДобавления DATETIME, Файл LONGBINARY,
    CONSTRAINT PK_Документы PRIMARY KEY (ИНН, КодАрендодателя, КодСубъектаРФ, КодВидПраваПользования, ДатаДоговора, НомерДоговора, ДоговорИлиТорг, ТоргиСостоялись, Название),
    CONSTRAINT FK_Документы_ИНН FOREIGN KEY (ИНН) REFERENCES РеестрЛесопользователей (ИНН) ON UPDATE CASCADE ON DELETE CASCADE,
    CONSTRAINT FK_Документы_Арендодатели FOREIGN KEY (КодАрендодателя) REFERENCES Арендодатели (КодАрендодателя) ON UPDATE CASCADE ON DELETE CASCADE);
-- Termination orders of a contract. Either field may be left empty, so they form no key.
CREATE TABLE Расторжения (ИНН TEXT(12), КодАрендодателя INTEGER, КодСубъектаРФ TEXT(2), КодВидПраваПользования TEXT(2),
    ДатаДоговора DATETIME, НомерДоговора TEXT(255), ДоговорИлиТорг TEXT(1), ТоргиСостоялись BIT,
    НомерПриказа TEXT(255), ДатаПриказа DATETIME,
    CONSTRAINT FK_Расторжения_ИНН FOREIGN KEY (ИНН) REFERENCES РеестрЛесопользователей (ИНН) ON UPDATE CASCADE ON DELETE CASCADE,
    CONSTRAINT FK_Расторжения_Арендодатели FOREIGN KEY (КодАрендодателя) REFERENCES Арендодатели (КодАрендодателя) ON UPDATE CASCADE ON DELETE CASCADE);
CREATE VIEW АрендаторыВбд AS SELECT КодАрендодателя, Название FROM Арендодатели;
-- Deletes the lessors that no contract names, but the region's own lessor (code 0).
CREATE PROCEDURE [_УдалениеАрендодателяБезДоговора] AS DELETE FROM Арендодатели
    WHERE КодАрендодателя <> 0 AND КодАрендодателя NOT IN (SELECT КодАрендодателя FROM Договоры);
