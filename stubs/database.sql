-- Stand-in for the host's database (not its schema): the tables that the handler's SQL and package reads name.
CREATE TABLE rt_company (company_code TEXT PRIMARY KEY, company_name TEXT, ebatch INTEGER);
CREATE TABLE rt_analyte (cas_rn TEXT PRIMARY KEY, chemical_name TEXT, ebatch INTEGER);
CREATE TABLE rt_sample_type (sample_type_code TEXT PRIMARY KEY, sample_type_desc TEXT, needs_parent_sample TEXT, ebatch INTEGER);
CREATE TABLE rt_file_type (file_type TEXT PRIMARY KEY, file_extension TEXT, ebatch INTEGER);
CREATE TABLE rt_qualifier (qualifier TEXT PRIMARY KEY, qualifier_desc TEXT, ebatch INTEGER);
CREATE TABLE rt_matrix_class (matrix_class TEXT PRIMARY KEY, matrix_class_desc TEXT, status_flag TEXT, ebatch INTEGER);
CREATE TABLE dt_location (facility_id INTEGER, sys_loc_code TEXT, ebatch INTEGER, PRIMARY KEY (facility_id, sys_loc_code));
CREATE TABLE dt_subfacility (facility_id INTEGER, subfacility_code TEXT, ebatch INTEGER, PRIMARY KEY (facility_id, subfacility_code));
CREATE TABLE dt_sample (sample_id INTEGER PRIMARY KEY, facility_id INTEGER, sys_sample_code TEXT, ebatch INTEGER);
CREATE TABLE dt_test (test_id INTEGER PRIMARY KEY, facility_id INTEGER, sample_id INTEGER, analytic_method TEXT, analysis_date DATETIME, fraction TEXT, test_type TEXT, column_number TEXT, ebatch INTEGER);
CREATE TABLE st_group_type (group_type TEXT PRIMARY KEY, group_type_desc TEXT);
