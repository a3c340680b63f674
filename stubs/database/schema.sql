-- Stand-in for the host's database: the tables and columns the handler's SQL reads and filters on
-- (SQLite, opened through Mono.Data.Sqlite by EarthSoft.Common.Data.Connection), and a few rows to
-- try it with: two facilities, with projects (dt_task), locations and samples of each, and a file.
create table dt_facility (
    facility_id integer primary key,
    facility_code text not null unique
);
create table dt_task (
    facility_id integer not null references dt_facility (facility_id),
    task_code text not null,
    primary key (facility_id, task_code)
);
create table dt_location (
    facility_id integer not null references dt_facility (facility_id),
    sys_loc_code text not null,
    primary key (facility_id, sys_loc_code)
);
create table dt_sample (
    sample_id integer primary key,
    facility_id integer not null references dt_facility (facility_id),
    sys_sample_code text not null,
    unique (facility_id, sys_sample_code)
);
create table dt_file (
    file_id integer primary key,
    facility_id integer not null references dt_facility (facility_id),
    file_name text,
    file_type text,
    place_type text,
    place_code text,
    place_subcode text,
    title text,
    author text,
    remark text,
    publisher text,
    file_date text,
    content blob
);

insert into dt_facility (facility_id, facility_code) values (1, 'ORG1'), (2, 'ORG2');
insert into dt_task (facility_id, task_code) values (1, 'PRJ1'), (1, 'PRJ2'), (2, 'PRJ3');
insert into dt_location (facility_id, sys_loc_code) values (1, 'PARK_L1'), (1, 'PARK_L3'), (2, 'PARK_L9');
insert into dt_sample (sample_id, facility_id, sys_sample_code) values (1, 1, 'A9'), (2, 1, 'A8'), (3, 2, 'B1');
insert into dt_file (file_id, facility_id, file_name, file_type, place_type, place_code, title)
    values (10, 1, 'report.pdf', '.pdf', 'Location_ID', 'PARK_L1', 'Site report');
