-- The tests' bills: HOSP1 from 13/12/2026 to 15/12/2026, with a bill a day before and after, and one of HOSP2.
INSERT INTO LabTest (BillNo, BillDate, RefHosp, PatientType, PatientID, PatientName, ProcedureGroup, ProcedureName, Cancelled, ResultEntered, ResultChecked, ResultPrinted, DocAttached, Result) VALUES
('B001', '2026-12-13 00:00:00', 'HOSP1', 'OP', 'P001', 'john smith', 'HAEMATOLOGY', 'complete blood count', 0, 1, 1, 1, 1, 'Hb 13.5 g/dL'),
('B002', '2026-12-15 23:30:00', 'HOSP1', 'IP', 'P002', NULL, 'BIOCHEMISTRY', 'blood glucose', 0, 1, 0, 0, 0, NULL),
('B003', '2026-12-14 10:00:00', 'HOSP1', 'OP', 'P003', 'mary jones', 'BIOCHEMISTRY', 'urea & electrolytes', 1, 0, 0, 0, 0, NULL),
('B004', '2026-12-12 23:59:00', 'HOSP1', 'OP', 'P004', 'early bird', 'HAEMATOLOGY', 'complete blood count', 0, 1, 1, 0, 0, 'Hb 12.0 g/dL'),
('B005', '2026-12-16 00:00:00', 'HOSP1', 'OP', 'P005', 'late comer', 'HAEMATOLOGY', 'complete blood count', 0, 1, 1, 0, 0, 'Hb 14.1 g/dL'),
('B006', '2026-12-14 09:00:00', 'HOSP2', 'OP', 'P006', 'other hospital', 'HAEMATOLOGY', 'complete blood count', 0, 1, 1, 0, 0, 'Hb 11.0 g/dL'),
('B007', '2026-12-14 11:00:00', 'HOSP1', 'IP', 'P007', NULL, 'HAEMATOLOGY', 'haemoglobin', 0, 1, 1, 1, 0, 'Hb 9.8 g/dL'),
('B008', '2026-12-15 08:00:00', 'HOSP1', 'OP', 'P008', 'raj kumar', 'HAEMATOLOGY', 'complete blood count', 0, 0, 0, 0, 0, NULL),
('B009', '2026-12-14 12:00:00', 'HOSP1', 'OP', 'P009', 'no procedure', NULL, NULL, 1, 0, 0, 0, 0, NULL),
('B010', '2026-12-14 13:00:00', 'HOSP1', 'OP', 'P010', 'sam roe', NULL, 'vitamin d', 0, 0, 0, 0, 0, NULL);
