-- Schema and EMR item master data of the EMR template screen (PostgreSQL).

-- EMR items: type 10 complaints, type 2 examination.
CREATE TABLE EMR_ITEMS (
    EDN_SLNO integer PRIMARY KEY,
    EDN_TYPE integer NOT NULL,
    EDC_DESC varchar(100) NOT NULL,
    EDC_CONTROLTYPE varchar(20) NOT NULL DEFAULT 'TEXTBOX',
    EDC_CONTROLDATA varchar(20) NOT NULL DEFAULT '',
    EDC_MANDATORYCOMPLAINTS char(1) NOT NULL DEFAULT 'N',
    EDC_REPKEY varchar(20)
);

-- A doctor's favourite items, in the doctor's order.
CREATE TABLE EMR_FAVOURITES (
    EFC_DOCODE varchar(10) NOT NULL,
    EFN_ITEMSLNO integer NOT NULL REFERENCES EMR_ITEMS,
    EFN_ORDER integer NOT NULL
);

-- Templates: one row for each item's text, the rows of one template sharing TMN_SLNO.
CREATE SEQUENCE EMR_TEMPLATE_SLNO;
CREATE TABLE EMR_TEMPLATE (
    TMN_SLNO integer NOT NULL,
    TMC_TYPE varchar(10) NOT NULL,
    TMC_DESC text NOT NULL,
    TMC_MAINDESC varchar(200) NOT NULL,
    TMC_KEYWORD varchar(100) NOT NULL,
    TMC_DOCODE varchar(10) NOT NULL,
    TMC_STATUS char(1) NOT NULL
);

-- Consultations, what was entered in them and past history.
CREATE TABLE EMR_OPCONSULT (OPN_KEY serial PRIMARY KEY, OPC_VISITNO varchar(20), OPC_PTNO varchar(20), OPC_DOCODE varchar(10));
CREATE TABLE EMR_CONSULTDATA (ECN_OPNKEY integer, ECN_ITEMSLNO integer, ECC_PERIOD varchar(10), ECN_PERIODTYPE integer, ECC_REMARKS text);
CREATE TABLE EMR_PASTHISTORY (PHC_PTNO varchar(20), PHC_VISITNO varchar(20), PHC_PASTHISTORY text);

INSERT INTO EMR_ITEMS (EDN_SLNO, EDN_TYPE, EDC_DESC, EDC_CONTROLTYPE, EDC_CONTROLDATA, EDC_REPKEY) VALUES
    (1, 10, 'Fever', 'TEXTBOX', '', NULL),
    (2, 10, 'Cough', 'TEXTBOX', '', NULL),
    (3, 10, 'Headache', 'TEXTBOX', '', NULL),
    (4, 10, 'Past history', 'TEXTBOX', '', 'PASTHISTORY'),
    (21, 2, 'Pulse', 'TEXTBOX', '', NULL),
    (22, 2, 'Blood pressure', 'TEXTBOX', '', NULL),
    (23, 2, 'Last menstrual period', 'DATETEXTBOX', 'dd/MM/yyyy', NULL);

INSERT INTO EMR_FAVOURITES (EFC_DOCODE, EFN_ITEMSLNO, EFN_ORDER) VALUES
    ('D001', 3, 1),
    ('D001', 1, 2);
