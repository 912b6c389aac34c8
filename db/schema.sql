-- The tables that the printout reads.
CREATE TABLE hospital (
    hocode text PRIMARY KEY,
    hospitalname text NOT NULL,
    hospitaladdress1 text,
    hospitaladdress2 text,
    hospitaladdress3 text,
    hospitaladdress4 text,
    hospitalphone text,
    hospitalemail text
);

CREATE TABLE hospitalnotes (
    mhc_hocode text PRIMARY KEY REFERENCES hospital,
    mhc_resdeliveryremark text,
    mhc_labresultfooter text
);

CREATE TABLE userprofile (
    usercode text PRIMARY KEY,
    username text NOT NULL
);

CREATE TABLE patient (
    pt_no text PRIMARY KEY,
    sac_alias text,
    ptc_name text NOT NULL,
    ptc_sex text,
    ptn_yearage integer,
    ptn_monthage integer,
    ptn_dayage integer
);

CREATE TABLE bill (
    bmcslno text PRIMARY KEY,
    bmccnt integer NOT NULL,
    bm_no text NOT NULL,
    pt_no text NOT NULL REFERENCES patient,
    bmd_date timestamp,
    rhc_desc text,
    refdoc_name text,
    doc_name text,
    ip_no text,
    bedno text,
    orderno text,
    bmc_mlc text,
    insured text NOT NULL DEFAULT 'N'
);

CREATE TABLE result (
    bmcslno text NOT NULL REFERENCES bill,
    seq integer NOT NULL,
    pdcode text NOT NULL,
    status text NOT NULL,
    result text NOT NULL,
    rsltedt timestamp,
    rsltckt timestamp,
    PRIMARY KEY (bmcslno, seq)
);
