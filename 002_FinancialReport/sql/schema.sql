-- FinancialReport's tables and procedures, in MariaDB's dialect, as the SQL Server stand-in runs them.

-- The output SP of each report code.
CREATE TABLE dtpkg_qk_code_mst (qk_rpt_code VARCHAR(40) PRIMARY KEY, qk_rpt_output_sp VARCHAR(128));

-- A package run's workbook name, found by OU and schedule date (Getfilename).
CREATE TABLE dtpkg_sch_hdr (sch_ou INT, sch_pkg_id VARCHAR(40), sch_run_number VARCHAR(20), sch_date DATE, sch_file_name VARCHAR(200));

-- The report sheets of a package run (GetOutSPdetails).
CREATE TABLE dtpkg_sch_dtl (sch_ou INT, sch_pkg_id VARCHAR(40), sch_run_number VARCHAR(20), sch_rpt_code VARCHAR(40), sch_sheet_code VARCHAR(31), sch_due_date DATE, sch_rpt_type VARCHAR(40));

-- Where a report type is delivered (GetFTPInfo): with no server name FTPPath is a UNC share.
CREATE TABLE dfset_ftp_setup (dfset_ou INT, dfset_rpt_type VARCHAR(40), FTPPath VARCHAR(400), DFSET_UPLOADUSR_NAME VARCHAR(100), DFSET_UPLOADUSR_PWD VARCHAR(100), dfset_ofmsftp_servername VARCHAR(100));

-- A package run's status is its newest row. Rows are only added, so the status -1 that InsertError
-- writes on its own connection waits on no lock of the open report transaction and outlives its rollback.
CREATE TABLE dtpkg_sch_status (st_id INT AUTO_INCREMENT PRIMARY KEY, st_ou INT, st_pkg_id VARCHAR(40), st_run_number VARCHAR(20), st_rpt_type VARCHAR(40), st_rpt_code VARCHAR(40), st_stage INT, st_gen_file VARCHAR(200), st_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP);

CREATE TABLE dtpkg_error_log (err_id INT AUTO_INCREMENT PRIMARY KEY, err_ou INT, err_pkg_id VARCHAR(40), err_run_number VARCHAR(20), err_msg TEXT, err_occured_at VARCHAR(400), err_at TIMESTAMP DEFAULT CURRENT_TIMESTAMP);

CREATE PROCEDURE dtpkp_sch_status_update_sp(p_stage VARCHAR(10), p_ou INT, p_pkg_id VARCHAR(40), p_run_number VARCHAR(20), p_gen_file VARCHAR(200))
  INSERT INTO dtpkg_sch_status (st_ou, st_pkg_id, st_run_number, st_stage, st_gen_file) VALUES (p_ou, p_pkg_id, p_run_number, p_stage, p_gen_file);

CREATE PROCEDURE jv_accr_status_update_sp(p_stage VARCHAR(10), p_ou INT, p_pkg_id VARCHAR(40), p_run_number VARCHAR(20), p_rpt_type VARCHAR(40), p_rpt_code VARCHAR(40), p_gen_file VARCHAR(200))
  INSERT INTO dtpkg_sch_status (st_ou, st_pkg_id, st_run_number, st_rpt_type, st_rpt_code, st_stage, st_gen_file) VALUES (p_ou, p_pkg_id, p_run_number, p_rpt_type, p_rpt_code, p_stage, p_gen_file);

CREATE PROCEDURE dtpkp_error_log_sp(p_ou INT, p_pkg_id VARCHAR(40), p_run_number VARCHAR(20), p_msg TEXT, p_occured_at VARCHAR(400))
  INSERT INTO dtpkg_error_log (err_ou, err_pkg_id, err_run_number, err_msg, err_occured_at) VALUES (p_ou, p_pkg_id, p_run_number, p_msg, p_occured_at);
