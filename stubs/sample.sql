-- Stand-in for the rest of the hospital's database: a small sample of doctors, patients, a visit
-- with its consultation, an admission, a holiday, the physiotherapy lists and procedure orders.
INSERT INTO DOCTOR VALUES ('D001', 'Asha Menon', 'N'), ('D002', 'Ravi Kumar', 'N'), ('P001', 'Anil Thomas', 'Y'), ('P002', 'Meera Nair', 'Y');
INSERT INTO SETTINGS VALUES ('DEFAULTPHYSIODOC', 'P002');
INSERT INTO PATIENT VALUES ('PT001', 'John Mathew', 12, 4, 45), ('PT002', 'Lakshmi Das', 3, 1, 62);
INSERT INTO OP_CONSULT (OPN_KEY, OPN_VISITNO, OPN_PTNO, OPN_DOCODE, OPN_VISITDATE) VALUES (1, 'V001', 'PT001', 'D001', '2026-12-01 00:00:00');
INSERT INTO OP_DIAGNOSIS VALUES (1, 'M54.5', 'Low back pain', 1), (1, 'M25.56', 'Knee pain', 2);
INSERT INTO VISIT_REFERENCE VALUES ('V001', 'Refer for back exercises', 'D002'), ('IP001', 'Post-operative mobilisation', 'D002');
INSERT INTO ADMISSION VALUES ('IP001', 'PT002', '2026-12-10 00:00:00');
INSERT INTO HOLIDAY VALUES ('H01', '2026-12-25 00:00:00');
INSERT INTO PHY_SESSION VALUES (1, 'Morning'), (2, 'Afternoon');
INSERT INTO PHY_PROCEDURE VALUES ('PR01', 'Ultrasound therapy', NULL), ('PR02', 'Interferential therapy', NULL), ('PR03', 'Gait training', 'D001');
INSERT INTO PHY_TREATMENT VALUES ('T01', 'Hot pack'), ('T02', 'Stretching exercises');
INSERT INTO PHY_DIAGNOSIS VALUES ('PD01', 'Lumbar spondylosis', 'D001'), ('PD02', 'Frozen shoulder', 'D001'), ('PD03', 'Post fracture stiffness', 'D002');
INSERT INTO PROCEDURE_ORDER VALUES ('PT001', 'V001', 'PR01'), ('PT001', 'V001', 'PR02');
