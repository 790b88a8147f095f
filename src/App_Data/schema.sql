-- The EMR database that the allergy page reads and writes (SQLite).
-- The start command creates App_Data/emr.db from this file when that file is missing.

-- A patient's recorded allergies, in the order they were saved (SlNo). A drug allergy has no AllergyType;
-- an external medicine keeps its codes in ExtMedGenericCode/ExtMedicineCode instead of GenericCode/ItemCode.
-- An other allergy has an AllergyType; "No Known Allergies" is one row with OtherAllergy = 'NKA' and no type.
CREATE TABLE Allergies (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    PatientNo TEXT NOT NULL,
    SlNo INTEGER NOT NULL,
    GenericCode TEXT,
    GenericName TEXT,
    ItemCode TEXT,
    MedicineItem TEXT,
    ExtMedGenericCode TEXT,
    ExtMedicineCode TEXT,
    AllergyType TEXT REFERENCES AllergyType (Code),
    OtherAllergy TEXT,
    Remarks TEXT,
    DoctorCode TEXT,
    VisitNo TEXT,
    UserCode TEXT,
    EditDate DATETIME
);
CREATE INDEX IX_Allergies_Patient ON Allergies (PatientNo, SlNo);

-- The kinds of other allergy, named as the page's drop-down names them.
CREATE TABLE AllergyType (Code TEXT PRIMARY KEY, Name TEXT NOT NULL);
INSERT INTO AllergyType (Code, Name) VALUES
    ('F', 'Food Allergies'), ('S', 'Seasonal Allergies'), ('P', 'Pet Allergies'),
    ('E', 'Enviormental Allergies'), ('O', 'Other Allergies ');

CREATE TABLE DoctorSettings (
    DoctorCode TEXT PRIMARY KEY,
    ExternalMedicineDefault INTEGER NOT NULL DEFAULT 0
);

-- One row: the hospital's settings.
CREATE TABLE HospitalSettings (ShowRemarksinAllergy INTEGER NOT NULL DEFAULT 1);
INSERT INTO HospitalSettings (ShowRemarksinAllergy) VALUES (1);

-- The outpatient consultation of a visit; a locked one can no longer be edited.
CREATE TABLE OpConsultation (
    OpnKey INTEGER PRIMARY KEY AUTOINCREMENT,
    VisitNo TEXT NOT NULL,
    PatientNo TEXT NOT NULL,
    DoctorCode TEXT NOT NULL,
    VisitDate DATETIME NOT NULL,
    UserCode TEXT,
    Locked INTEGER NOT NULL DEFAULT 0
);

-- Discharged admissions: a row once the admission (IPNo) is discharged.
CREATE TABLE IPDischarge (IPNo TEXT PRIMARY KEY, Status TEXT NOT NULL, DischargeDate DATETIME);

-- The hospital's drug list, which the generic and brand look-up answers from.
CREATE TABLE Generic (GenericCode TEXT PRIMARY KEY, GenericName TEXT NOT NULL);
CREATE TABLE Brand (
    ItemCode TEXT PRIMARY KEY,
    ItemName TEXT NOT NULL,
    GenericCode TEXT NOT NULL REFERENCES Generic (GenericCode)
);
INSERT INTO Generic (GenericCode, GenericName) VALUES
    ('G001', 'Paracetamol'), ('G002', 'Amoxicillin'), ('G003', 'Ibuprofen'), ('G004', 'Aspirin'),
    ('G005', 'Diclofenac'), ('G006', 'Penicillin V'), ('G007', 'Ciprofloxacin'), ('G008', 'Sulfamethoxazole');
INSERT INTO Brand (ItemCode, ItemName, GenericCode) VALUES
    ('B001', 'Crocin 500', 'G001'), ('B002', 'Calpol 650', 'G001'), ('B003', 'Mox 250', 'G002'),
    ('B004', 'Novamox 500', 'G002'), ('B005', 'Brufen 400', 'G003'), ('B006', 'Disprin 325', 'G004'),
    ('B007', 'Ecosprin 75', 'G004'), ('B008', 'Voveran 50', 'G005'), ('B009', 'Penivoran 400', 'G006'),
    ('B010', 'Ciplox 500', 'G007'), ('B011', 'Septran DS', 'G008');
