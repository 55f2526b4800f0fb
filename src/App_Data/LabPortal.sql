-- The lab database's billed tests: one row per test on a bill.
CREATE TABLE LabTest (
    BillNo TEXT NOT NULL,
    BillDate DATETIME NOT NULL,
    RefHosp TEXT NOT NULL,
    PatientType TEXT NOT NULL,
    PatientID TEXT NOT NULL,
    PatientName TEXT,
    ProcedureGroup TEXT,
    ProcedureName TEXT,
    Cancelled INTEGER NOT NULL DEFAULT 0,
    ResultEntered INTEGER NOT NULL DEFAULT 0,
    ResultChecked INTEGER NOT NULL DEFAULT 0,
    ResultPrinted INTEGER NOT NULL DEFAULT 0,
    DocAttached INTEGER NOT NULL DEFAULT 0,
    Result TEXT
);
