-- Tables of the dialysis appointment page (PostgreSQL).

CREATE TABLE machines (
    eq_code  varchar(20) PRIMARY KEY,
    eq_name  varchar(100) NOT NULL,
    eq_type  char(1) NOT NULL,            -- 'D': dialysis machine
    ho_code  varchar(20) NOT NULL
);

CREATE TABLE machine_schedules (
    sch_code     serial PRIMARY KEY,
    eq_code      varchar(20) NOT NULL REFERENCES machines,
    from_date    date NOT NULL,
    to_date      date NOT NULL,
    from_time    time NOT NULL,
    to_time      time NOT NULL,
    break_start  time NOT NULL,
    break_end    time NOT NULL,
    slot_minutes integer NOT NULL,
    title        varchar(100)
);

CREATE TABLE dialysis_visits (
    dv_slno      serial PRIMARY KEY,
    pt_no        varchar(20),
    dvc_pendtest char(1) NOT NULL DEFAULT 'N'
);

CREATE TABLE bookings (
    dbn_slno          serial PRIMARY KEY,
    eq_code           varchar(20) NOT NULL REFERENCES machines,
    dv_slno           integer NOT NULL REFERENCES dialysis_visits,
    book_date         date NOT NULL,
    from_time         time NOT NULL,
    to_time           time NOT NULL,
    pt_no             varchar(20),        -- null: a new patient
    ip_no             varchar(20),        -- set: an in-patient
    dbc_ptname        varchar(100) NOT NULL,
    dbc_confirm       char(1) NOT NULL DEFAULT 'N',
    dbc_mark          char(1),            -- 'Y': arrived
    dbc_emergencymark char(1) NOT NULL DEFAULT 'N',
    dbc_bookcancel    char(1) NOT NULL DEFAULT 'N'
);

CREATE TABLE slot_blocks (
    eq_block_no  serial PRIMARY KEY,
    eq_code      varchar(20) NOT NULL REFERENCES machines,
    block_date   date NOT NULL,
    from_time    time NOT NULL,
    to_time      time NOT NULL,
    remarks      varchar(200),
    block_cancel char(1) NOT NULL DEFAULT 'N'
);

CREATE TABLE user_menu_rights (
    ho_code        varchar(20) NOT NULL,
    user_code      varchar(20) NOT NULL,
    module         varchar(10) NOT NULL,
    cmenu_uniqueid varchar(30) NOT NULL,
    PRIMARY KEY (ho_code, user_code, module, cmenu_uniqueid)
);

CREATE TABLE doctors (
    docode     varchar(20) PRIMARY KEY,
    docname    varchar(100) NOT NULL,
    speciality varchar(100) NOT NULL
);
