-- Tables read by SBSTools (ks000/ks001). Plain PostgreSQL, can be loaded again.
CREATE TABLE IF NOT EXISTS T900 (
    T900_Key   text PRIMARY KEY,
    T900_Value text
);

CREATE TABLE IF NOT EXISTS S001 (
    S001_UserId text PRIMARY KEY,
    S001_Group  text
);

-- Configurations, e.g. print configurations (S997_Type 'PRINT') as <root>...</root>.
CREATE TABLE IF NOT EXISTS S997 (
    S997_Group  text NOT NULL,
    S997_ApplKz text NOT NULL,
    S997_Name   text NOT NULL,
    S997_Type   text NOT NULL,
    S997_Xml    text,
    PRIMARY KEY (S997_Group, S997_ApplKz, S997_Name, S997_Type)
);

-- Texts by language, type (MSG, TABLE, FORM, ...) and key.
CREATE TABLE IF NOT EXISTS S998 (
    S998_Lang text NOT NULL,
    S998_Type text NOT NULL,
    S998_Key  text NOT NULL,
    S998_Text text,
    PRIMARY KEY (S998_Lang, S998_Type, S998_Key)
);

-- Printer settings per user, host, application and print name.
CREATE TABLE IF NOT EXISTS P030 (
    P030_UserId      text NOT NULL,
    P030_HostName    text NOT NULL,
    P030_ApplKz      text NOT NULL,
    P030_Param       text NOT NULL,
    P030_PrinterName text DEFAULT '',
    P030_Orientation text DEFAULT '',
    P030_Copies      integer DEFAULT 1,
    P030_PageVon     integer DEFAULT 1,
    P030_PageBis     integer DEFAULT 9999,
    P030_Preview     boolean DEFAULT true,
    P030_Zoom        integer DEFAULT 100,
    PRIMARY KEY (P030_UserId, P030_HostName, P030_ApplKz, P030_Param)
);

INSERT INTO T900 (T900_Key, T900_Value) VALUES ('ReportsFoodLine', '0')
    ON CONFLICT DO NOTHING;

INSERT INTO S998 (S998_Lang, S998_Type, S998_Key, S998_Text) VALUES
    ('DE', 'MSG', 'MSG0038', 'Die Berichtsdatei wurde nicht gefunden: _Msg1'),
    ('DE', 'MSG', 'MSG0042', 'Fehler beim Drucken: _Msg1')
    ON CONFLICT DO NOTHING;
