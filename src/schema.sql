-- The tables and columns that SchedulerInterface's SQL uses.
create table scheduler_interfaces (
    scheduler_interface_id int,
    client_access_key_id varchar(100),
    client_secret_key varchar(100)
);

create table patient (
    patient_id int,
    first_name varchar(50),
    last_name varchar(50),
    middle_initial varchar(50),
    date_of_birth datetime,
    sex varchar(10),
    create_dt datetime,
    phone_1 varchar(20),
    phone_2 varchar(20),
    ext_1 varchar(10),
    ext_2 varchar(10),
    mobile_phone_1 varchar(20),
    email_address varchar(100),
    status varchar(20)
);

create table appointments (
    appointment_id int,
    patient_id int,
    provider_id int,
    case_id int,
    status_id int,
    start_dt datetime,
    end_dt datetime,
    create_dt datetime,
    update_dt datetime,
    confirmed varchar(1)
);

create table appointments_removed (
    appointment_id int,
    patient_id int,
    provider_id int,
    case_id int,
    status_id int,
    start_dt datetime,
    end_dt datetime,
    create_dt datetime,
    update_dt datetime
);

create table cases (
    case_id int,
    office_id int
);

create table offices (
    office_id int,
    name varchar(100),
    address1 varchar(100),
    address2 varchar(100),
    city varchar(50),
    state varchar(20),
    zip varchar(10),
    phone1 varchar(20),
    phone2 varchar(20)
);

create table appointment_status (
    status_id int,
    description varchar(50)
);

create table providers (
    provider_id int,
    first_name varchar(50),
    last_name varchar(50),
    phone1 varchar(20),
    phone2 varchar(20)
);

create table scheduler_tasks (
    task_id int,
    external_task_id int,
    type_key varchar(100),
    type_name varchar(100),
    priority_level int,
    task_message varchar(4000),
    task_dt datetime,
    task_data_key varchar(100),
    task_data_value varchar(4000),
    update_dt datetime,
    status varchar(20)
);
