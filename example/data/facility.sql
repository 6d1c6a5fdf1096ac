-- The host's facility database for the example: projects (dt_task) and locations (dt_location) by facility.
create table dt_task (facility_id integer, task_code text);
create table dt_location (facility_id integer, sys_loc_code text);
insert into dt_task values (1, 'PRJ-DB');
insert into dt_task values (2, 'PRJ-ELSEWHERE');
insert into dt_location values (1, 'STA-DB');
insert into dt_location values (2, 'STA-ELSEWHERE');
