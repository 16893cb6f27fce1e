-- Rows for tests/ConfigDbTests.vb; each "no:" row is one the code leaves out.
INSERT INTO T_CONFIG_UEBERNAHME_BESCHREIB (CONFIG_ID, CONFIG_NAME1, CONFIG_NAME2, DwfExport_Enable, DwfExport_isTemplate) VALUES
 (1, 'Plan A', 'Haus', TRUE, TRUE), (4, 'Plan B', '', FALSE, NULL),
 (2, '', 'no: no name', FALSE, FALSE), (3, 'no: flag NULL', '', NULL, FALSE);
INSERT INTO T_GEWERK VALUES (10, 'Haus', 'Raum', FALSE, FALSE, FALSE, TRUE), (11, 'Haus', 'Tuer', TRUE, FALSE, FALSE, FALSE),
 (12, 'Haus', 'Wand', FALSE, TRUE, FALSE, FALSE), (13, 'Haus', 'no: no kind', FALSE, FALSE, FALSE, FALSE);
INSERT INTO T_CONFIG_UEBERNAHME_DEFINITION (ID, CONFIG_ID, GEWERK_ID, XML_LAYER, CheckDoubleID) VALUES
 (100, 1, 10, 'Bau;Raeume', 1), (101, 1, 11, '', 0), (102, 1, 12, 'no: CheckDoubleID NULL', NULL),
 (103, 1, 13, '', 0), (104, 1, 99, 'no: no trade', 0), (105, 4, 12, '', 0);
INSERT INTO T_ADDFUNC VALUES (1, 1, 'Pumpe', 'PumpFunc', 'Start', '10', '11', 'NR', 'L1', '\Blk\A'),
 (2, 1, 'Ohne', 'F2', '', '', '12', '', '', ''), (3, 1, 'no: base', 'F3', '', 'x', '11', '', '', ''),
 (4, 1, 'no: func', '', '', '', '11', '', '', ''), (5, 4, 'other config', 'F5', '', '', '11', '', '', '');
INSERT INTO T_CHECKATTRIBUTEVALUES VALUES ('Tuer*', 'L1', 'nr', FALSE, 'T###', TRUE), ('Fenster', '', 'nr', TRUE, '', FALSE),
 ('', 'L1', 'no: block', FALSE, '', FALSE), ('W', 'L1', 'no: flag NULL', NULL, '', FALSE);
INSERT INTO T_AttributeTranslate VALUES ('Tuer', 'DOOR', 'nr,NUMMER;alt', 'NR'), ('tuer', 'tuer', 'nr', 'no: later');
INSERT INTO T_GEWERK_IFC VALUES (10, 'IfcSpace'), (11, 'IfcDoor'), (10, 'no: later');
INSERT INTO T_ITEMS_AREA VALUES ('A.DWG', 10, NULL, NULL), ('A.DWG', 10, '', NULL), ('A.DWG', 10, '20200101', NULL),
 ('A.DWG', 10, NULL, 'x'), ('B.DWG', 10, NULL, NULL);
INSERT INTO T_ITEMS_DRAWING_REF VALUES ('A.DWG', 10, NULL), ('A.DWG', 11, ''), ('B.DWG', 10, NULL);
INSERT INTO T_ITEMS_GEOM VALUES ('A.DWG'), ('B.DWG');
