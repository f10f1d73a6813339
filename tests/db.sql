-- The host database's tables and rows that the handler's queries read, with only the columns they use.
create table dt_facility (facility_id int, facility_code text, coord_type_code text);
create table dt_location (facility_id int, sys_loc_code text, x_coord numeric, y_coord numeric);
create view vw_location as select * from dt_location;
create table dt_well (facility_id int, sys_loc_code text, top_casing_elev numeric);
create table dt_sample (facility_id int, sample_id int, sys_sample_code text, sample_date timestamp, sys_loc_code text);
create table rt_company (company_code text, company_type text);
create table st_config (config_section text, config_key text, object_type text, object_value text, string_value text);
create table dt_planned_sample (facility_id int, sample_id int, sys_sample_code text, parent_sample_code text, sample_name text, matrix_code text,
  sample_type_code text, sample_source text, sample_date timestamp, sys_loc_code text, sampler text, sampling_company_code text, task_code text);
create table dt_planned_test (facility_id int, sample_id int, contract_method_id int, mth_anl_group_code text);
create table dt_sample_plan_contract_method (contract_method_id int, analytic_method text, preservative text, contractor_code text);
create table rt_mth_anl_group (method_analyte_group_code text, group_type text);
create table rt_mth_anl_group_member (method_analyte_group_code text, cas_rn text);
create table rt_analyte (cas_rn text, chemical_name text);
create table dt_task (facility_id int, task_code text, task_desc text);
create table dt_lithology (facility_id int, sys_loc_code text, start_depth numeric, end_depth numeric, material_name text);

insert into dt_facility values (1, 'F1', 'LL'), (2, 'F2', 'LL');
insert into dt_location values (1, 'MW1', 100, 200), (1, 'MW2', 110, 210), (2, 'MW9', 0, 0);
insert into dt_well values (1, 'MW1', 105.5);
insert into dt_sample values (1, 10, 'MW1_S1', '2024-01-02 10:30', 'MW1'), (2, 20, 'MW9_S1', '2024-01-02 10:30', 'MW9');
insert into rt_company values ('DBCO', 'CONSULTANT'), ('DBLAB', 'LAB');
insert into st_config values ('EarthSoft.EDP.Formats', 'LORBETIA', 'column', 'analytic_method', 'FIELD PARAMS');
insert into dt_planned_sample values
  (1, 100, 'MW1_202401021030', null, 'S1', 'WG', 'N', 'Field', '2024-01-02 10:30', 'MW1', 'JD', 'ACME', 'T1'),
  (1, 101, 'MW2_202401031030', null, 'S2', 'WG', 'N', 'Field', '2024-01-03 10:30', 'MW2', 'JD', 'ACME', 'T2');
insert into dt_planned_test values (1, 100, 1, 'VOC'), (1, 100, 2, 'FIELDPARAM'), (1, 101, 1, 'VOC');
insert into dt_sample_plan_contract_method values (1, '8260B', 'HCL', 'LABCO'), (2, 'FIELD', null, null);
insert into rt_mth_anl_group values ('VOC', 'LAB'), ('FIELDPARAM', 'Field');
insert into rt_mth_anl_group_member values ('VOC', '71-43-2'), ('FIELDPARAM', 'PH');
insert into rt_analyte values ('71-43-2', 'Benzene'), ('PH', 'pH');
insert into dt_task values (1, 'T1', 'Spring sampling'), (1, 'T2', 'Summer sampling');
insert into dt_lithology values (1, 'MW1', 0, 5, 'Sand');
