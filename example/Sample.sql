-- Sample rows for the example: category names, and company 1's messages in categories 1 and 2.
INSERT INTO M_02_ITEM VALUES
    ('CRM_MSG', 0, 1, '納品書備考', 0, 0),
    ('CRM_MSG', 0, 2, '請求書備考', 0, 0),
    ('CRM_MSG', 0, 3, '領収書備考', 0, 0);
INSERT INTO M_95_MSG VALUES
    (1, 1, 1, '午前中にお届けします。', 0, 0),
    (1, 1, 2, '玄関前に置いてください。', NULL, NULL),
    (1, 1, 3, '旧住所へのお届け（無効）', 1, 0),
    (1, 1, 4, '削除したメッセージ', 0, 1),
    (1, 2, 1, '月末締め翌月末払いでお願いします。', 0, 0),
    (1, 2, 2, 'お振込手数料はご負担ください。', 0, 0);
