-- The tables that the dialog and cls_PelnotraCommonFunction read.

-- Item names; the dialog reads the names of ITEM区分 'CRM_MSG' (its MSG区分 values).
CREATE TABLE M_02_ITEM (
    ITEM区分 nvarchar(20) NOT NULL,
    見出区分 int NOT NULL,
    ITEMCD int NOT NULL,
    名称 nvarchar(50),
    有効FLG int,
    削除済FLG int,
    PRIMARY KEY (ITEM区分, 見出区分, ITEMCD)
);

-- Messages; 有効FLG 0 or NULL is valid, 削除済FLG other than 0 or NULL is deleted.
CREATE TABLE M_95_MSG (
    会社CD int NOT NULL,
    MSG区分 int NOT NULL,
    MSGCD int NOT NULL,
    MSG nvarchar(1000),
    有効FLG int,
    削除済FLG int,
    PRIMARY KEY (会社CD, MSG区分, MSGCD)
);

-- Consumption tax revisions: the day (yyyymmdd) from which 税No1 (percent) is in force.
CREATE TABLE M_90_消費税 (
    消費税改定日 int NOT NULL PRIMARY KEY,
    税No1 int NOT NULL
);
