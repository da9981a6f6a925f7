-- Stand-in for the host program's database, written from what src/ calls: the tables and columns
-- that the handlers' SQL names and that they read from the package, and the target tables that the
-- mapping functions write. No rows.
-- Make one with: sqlite3 my.db < stubs/database.sql
CREATE TABLE dt_facility (facility_id INTEGER PRIMARY KEY, facility_code TEXT, prp_agency TEXT, data_provider TEXT,
  facility_type TEXT, program_code TEXT, facility_name TEXT, address_1 TEXT, address_2 TEXT, city TEXT, county TEXT,
  state TEXT, country TEXT, postal_code TEXT, coord_type_code TEXT, phone_number TEXT, alt_phone_number TEXT,
  fax_number TEXT, email_address TEXT, remark TEXT, client TEXT, identifier TEXT, sys_region_code TEXT,
  project_manager TEXT, coord_unit TEXT, elev_unit TEXT);
CREATE TABLE dt_planned_sample (facility_id INTEGER, sample_id INTEGER, sys_sample_code TEXT, sample_name TEXT,
  matrix_code TEXT, sample_type_code TEXT, sample_source TEXT, sample_date DATETIME, sys_loc_code TEXT, sampler TEXT,
  sampling_company_code TEXT, task_code TEXT);
CREATE TABLE dt_planned_test (facility_id INTEGER, sample_id INTEGER, contract_method_id INTEGER, mth_anl_group_code TEXT);
CREATE TABLE dt_sample_plan_contract_method (contract_method_id INTEGER PRIMARY KEY, analytic_method TEXT,
  preservative TEXT, contractor_code TEXT);
CREATE TABLE rt_mth_anl_group (method_analyte_group_code TEXT PRIMARY KEY);
CREATE TABLE rt_mth_anl_group_member (method_analyte_group_code TEXT, cas_rn TEXT, total_or_dissolved TEXT);
CREATE TABLE rt_analyte (cas_rn TEXT PRIMARY KEY, chemical_name TEXT);
CREATE TABLE rt_analyte_detail (cas_rn TEXT, analyte_type TEXT, analyte_group TEXT, remark TEXT, status_flag TEXT);
CREATE TABLE rt_sample_type (sample_type_code TEXT PRIMARY KEY, needs_parent_sample TEXT);
CREATE TABLE rt_location_param_type (param_code TEXT PRIMARY KEY);
CREATE TABLE dt_task (facility_id INTEGER, task_code TEXT, task_desc TEXT);
CREATE TABLE dt_location (facility_id INTEGER, sys_loc_code TEXT);
CREATE VIEW vw_location AS SELECT facility_id, sys_loc_code FROM dt_location;
CREATE TABLE dt_lithology (sys_loc_code TEXT, start_depth REAL, end_depth REAL);
CREATE TABLE dt_sample (sample_id INTEGER PRIMARY KEY, facility_id INTEGER, sys_sample_code TEXT);
CREATE TABLE dt_test (test_id INTEGER PRIMARY KEY, sample_id INTEGER, analytic_method TEXT, analysis_date DATETIME,
  fraction TEXT, test_type TEXT);
CREATE TABLE dt_result (result_text TEXT, result_numeric REAL);
CREATE TABLE dt_equipment (EQUIP_SIZE TEXT, remark TEXT);
CREATE TABLE dt_atterberg (sample_id INTEGER, liquid_limit TEXT);
