-- The tables that Cylaza.Mediware.CAS.Domain reads, named after the columns that the page reads.

-- The diagnoses of a surgery request line, and of the theatre booking made for it.
-- sdn_primary: 1 Principal, 2 Secondary; sdn_report: 1 Provisional, 2 Final.
CREATE TABLE IF NOT EXISTS surgery_diagnosis (
    sr_code varchar(20) NOT NULL,
    sr_slno integer NOT NULL,
    tb_slno integer,
    ic_code varchar(20) NOT NULL,
    icc_desc varchar(500) NOT NULL,
    icc_version varchar(10),
    sdn_primary integer NOT NULL,
    sdn_report integer NOT NULL
);

-- A patient's consultations (visits) at a hospital.
CREATE TABLE IF NOT EXISTS consultation (
    patid varchar(20) NOT NULL,
    ho_code varchar(10) NOT NULL,
    opn_key varchar(20) NOT NULL,
    vsc_slno integer NOT NULL,
    do_code varchar(20) NOT NULL,
    vsc_date timestamp NOT NULL
);

-- The diagnoses of a consultation; ipop: IP inpatient, OP outpatient.
CREATE TABLE IF NOT EXISTS consultation_diagnosis (
    patid varchar(20) NOT NULL,
    ho_code varchar(10) NOT NULL,
    opn_key varchar(20) NOT NULL,
    vsc_slno integer NOT NULL,
    do_code varchar(20) NOT NULL,
    ipop char(2) NOT NULL,
    ic_code varchar(20) NOT NULL,
    icc_desc varchar(500) NOT NULL,
    icc_version varchar(10)
);
