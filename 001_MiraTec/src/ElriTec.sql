-- ElriTec database schema and reference rows, for MariaDB (stands in for the SQL Server database
-- the sync tool reads through OLE DB; see stubs/OleDb/OleDb.vb and stubs/db/start-db.sh).
-- Load into an empty or existing database: it drops and re-creates every table.
-- Guids are CHAR(36) (read back as System.Guid), flags are INT (never TINYINT(1), which reads back
-- as Boolean), dates DATETIME(3). Column names are lower case like the properties of Contact.

SET NAMES utf8mb4;
SET sql_mode = '';
ALTER DATABASE CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;

DROP TABLE IF EXISTS contact, address, communications, pref_communication_types, project, event,
  event_type, event_recurrence, event_attendee, user_sync_event, user_sync_contact, user_sync_email,
  email, document, document_contact, document_project, email_attachment, user_table,
  user_sync_options, user_contact, contact_checkbox, value_lists_values, ol_client, preferences,
  preferences_locale, pref_document_type, sync_deleted_items;

CREATE TABLE contact (
  contact_id CHAR(36) NOT NULL PRIMARY KEY,
  contact_type VARCHAR(50),
  contact_name VARCHAR(100),
  name_suffix VARCHAR(10),
  salutation VARCHAR(50),
  first_name VARCHAR(50),
  middle_initial VARCHAR(10),
  last_name VARCHAR(50),
  clc_contact_name_display VARCHAR(100),
  company_name VARCHAR(100),
  job_title VARCHAR(100),
  misc_comments TEXT,
  ol_client_id INT,
  clc_primary_communication VARCHAR(100),
  clc_primarycommunication VARCHAR(100),
  clc_flag_active INT,
  clc_flag_sync INT,
  clc_flag_billing VARCHAR(100),
  clc_sync_method VARCHAR(50),
  create_date DATETIME(3),
  modify_date DATETIME(3),
  category VARCHAR(100),
  user_id CHAR(36),
  account_number VARCHAR(50),
  flag_lock INT,
  misc_keywords VARCHAR(255),
  misc_referred VARCHAR(255),
  created_by_id CHAR(36),
  modified_by_id CHAR(36),
  qb_id VARCHAR(50),
  clc_account_balance DOUBLE,
  old_fmp_id CHAR(36),
  qblinkid VARCHAR(50),
  clc_retainer_balance DOUBLE
);

CREATE TABLE address (
  address_id CHAR(36) NOT NULL PRIMARY KEY,
  contact_id CHAR(36),
  salutation VARCHAR(50),
  first_name VARCHAR(50),
  middle_initial VARCHAR(10),
  last_name VARCHAR(50),
  company_name VARCHAR(50),
  address1 VARCHAR(100),
  address2 VARCHAR(100),
  city VARCHAR(50),
  zip VARCHAR(20),
  state VARCHAR(50),
  country VARCHAR(50),
  tab_name VARCHAR(20),
  tab_number INT,
  sync_flag INT,
  mailing_flag INT,
  ol_client_id INT,
  create_date DATETIME(3),
  modify_date DATETIME(3)
);

CREATE TABLE communications (
  communication_id CHAR(36) NOT NULL PRIMARY KEY,
  description VARCHAR(100),
  extension VARCHAR(10),
  contact_id CHAR(36),
  ol_client_id INT,
  communication_type_id CHAR(36),
  address_id CHAR(36),
  system_type_id SMALLINT,
  sort_order INT
);

CREATE TABLE pref_communication_types (
  communication_type_id CHAR(36) NOT NULL PRIMARY KEY,
  description VARCHAR(100),
  item_image INT
);

CREATE TABLE project (
  project_id CHAR(36) NOT NULL PRIMARY KEY,
  project_number VARCHAR(50),
  project_name VARCHAR(150),
  clc_project_name_full VARCHAR(255),
  folder VARCHAR(255) NOT NULL DEFAULT ''
);

CREATE TABLE event (
  event_id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  duration DOUBLE,
  description VARCHAR(1000),
  name VARCHAR(100),
  event_type_id CHAR(36),
  start_time TIME,
  end_time TIME,
  start_datetime DATETIME(3),
  end_datetime DATETIME(3),
  create_date DATETIME(3),
  event_date DATETIME(3),
  ol_client_id INT,
  clc_assigned_contact VARCHAR(255),
  clc_assigned_user VARCHAR(255),
  created_by_id CHAR(36),
  clc_eventstatus VARCHAR(50),
  flag_progress_done INT,
  flag_all_day_event INT,
  all_day_event INT,
  clc_flag_outlook INT,
  flag_repeating_event INT,
  event_recurrence_id CHAR(36),
  modify_date DATETIME(3),
  clc_project_number VARCHAR(50),
  clc_project_name VARCHAR(150),
  clc_project_name_full VARCHAR(255),
  project_id CHAR(36),
  event_type VARCHAR(50),
  ol_event_id VARCHAR(255)
);

CREATE TABLE event_type (
  event_type_id CHAR(36) NOT NULL PRIMARY KEY,
  name VARCHAR(50)
);

CREATE TABLE event_recurrence (
  event_recurrence_id CHAR(36) NOT NULL PRIMARY KEY,
  pattern VARCHAR(20),
  pattern_type INT,
  frequency INT,
  days_of_week VARCHAR(50),
  start_datetime DATETIME(3),
  stop_datetime DATETIME(3),
  range_type INT,
  number_of_occurrences INT,
  occurrence_end_by DATETIME(3),
  qualifier INT,
  dayofmonth INT,
  monthofyear INT,
  modify_date DATETIME(3)
);

CREATE TABLE event_attendee (
  event_attendee_id CHAR(36) NOT NULL PRIMARY KEY,
  event_id INT,
  contact_id CHAR(36),
  clc_user_name VARCHAR(100),
  ol_client_id INT,
  user_id CHAR(36)
);

CREATE TABLE user_sync_event (
  user_sync_event_id CHAR(36) NOT NULL PRIMARY KEY,
  user_id CHAR(36),
  event_id INT,
  ol_client_id INT,
  sync_id_outlook VARCHAR(255),
  flag_for_search INT
);

CREATE TABLE user_sync_contact (
  user_sync_contact_id CHAR(36) NOT NULL PRIMARY KEY,
  user_id CHAR(36),
  contact_id CHAR(36),
  ol_client_id INT,
  sync_id_outlook VARCHAR(255),
  flag_for_search INT
);

CREATE TABLE user_sync_email (
  user_sync_email_id CHAR(36) NOT NULL PRIMARY KEY,
  user_id CHAR(36),
  email_id CHAR(36),
  ol_client_id INT,
  sync_id_outlook VARCHAR(255)
);

CREATE TABLE email (
  email_id CHAR(36) NOT NULL PRIMARY KEY,
  create_date DATETIME(3),
  document_id CHAR(36),
  email_bcc VARCHAR(1000),
  email_cc VARCHAR(1000),
  email_date DATETIME(3),
  email_html_body LONGTEXT,
  email_sent_on DATETIME(3),
  email_status VARCHAR(300),
  email_subject VARCHAR(200),
  email_text_body LONGTEXT,
  email_to VARCHAR(1000),
  email_from VARCHAR(100),
  receive_date DATETIME(3),
  ol_client_id INT,
  category VARCHAR(50),
  modify_date DATETIME(3),
  email_path VARCHAR(300),
  created_by_id CHAR(36),
  clc_project_name VARCHAR(150)
);

CREATE TABLE document (
  document_id CHAR(36) NOT NULL PRIMARY KEY,
  create_date DATETIME(3),
  modify_date DATETIME(3),
  document_date DATETIME(3),
  description LONGTEXT,
  title VARCHAR(100),
  ol_client_id INT,
  pref_document_type_id CHAR(36),
  record_type VARCHAR(50),
  clc_file_type VARCHAR(100),
  clc_file_type_id CHAR(36),
  clc_file_type_icon VARCHAR(255),
  clc_file_type_icon_fullsize VARCHAR(255),
  clc_file_ext VARCHAR(20),
  document_status VARCHAR(50),
  doc_path VARCHAR(500),
  is_email INT,
  created_by_id CHAR(36),
  clc_project_number VARCHAR(50),
  clc_project_name VARCHAR(150),
  clc_project_name_full VARCHAR(255),
  file_storage_structure VARCHAR(500),
  clc_project_folder VARCHAR(500),
  is_attachment SMALLINT,
  parent_id CHAR(36),
  clc_project_id CHAR(36),
  file_name VARCHAR(500),
  is_folder INT
);

CREATE TABLE document_contact (
  document_contact_id CHAR(36) NOT NULL PRIMARY KEY,
  document_id CHAR(36),
  contact_id CHAR(36),
  ol_client_id INT,
  is_default_contact INT
);

CREATE TABLE document_project (
  document_project_id CHAR(36) NOT NULL PRIMARY KEY,
  document_id CHAR(36),
  project_id CHAR(36),
  ol_client_id INT
);

CREATE TABLE email_attachment (
  email_attachment_id CHAR(36) NOT NULL PRIMARY KEY,
  email_id CHAR(36),
  filepath VARCHAR(500),
  create_date DATETIME(3),
  created_by_id CHAR(36),
  modified_by_id CHAR(36),
  modify_date DATETIME(3),
  ol_client_id INT,
  document_id CHAR(36),
  filename_original VARCHAR(255),
  filename_encoded VARCHAR(255),
  filename_used VARCHAR(255)
);

CREATE TABLE user_table (
  user_id CHAR(36) NOT NULL PRIMARY KEY,
  user_sync_options_id CHAR(36),
  clc_user_name VARCHAR(100),
  contact_id CHAR(36)
);

CREATE TABLE user_sync_options (
  user_sync_options_id CHAR(36) NOT NULL PRIMARY KEY,
  user_id CHAR(36),
  outlook_folder VARCHAR(255),
  last_sync_contacts DATETIME(3),
  last_sync_events DATETIME(3),
  last_sync_emails DATETIME(3),
  email_signature_type VARCHAR(20),
  email_signature TEXT,
  flag_upload_attachment_on_server INT
);

CREATE TABLE user_contact (
  user_contact_id CHAR(36) NOT NULL PRIMARY KEY,
  user_id CHAR(36),
  contact_id CHAR(36),
  ol_client_id INT
);

CREATE TABLE contact_checkbox (
  contact_check_box_id CHAR(36) NOT NULL PRIMARY KEY,
  contact_id CHAR(36),
  is_visible INT,
  sort_order INT,
  ol_client_id INT,
  vl_values_id CHAR(36),
  is_selected INT
);

CREATE TABLE value_lists_values (
  vl_values_id CHAR(36) NOT NULL PRIMARY KEY,
  vl_id SMALLINT,
  description VARCHAR(100),
  sort_order INT
);

CREATE TABLE ol_client (
  ol_client_id INT NOT NULL PRIMARY KEY,
  eo_version VARCHAR(10)
);

CREATE TABLE preferences (
  preferences_id CHAR(36) NOT NULL PRIMARY KEY,
  preferences_locale_id CHAR(36),
  doc_storage_path_win VARCHAR(500)
);

CREATE TABLE preferences_locale (
  preferences_locale_id CHAR(36) NOT NULL PRIMARY KEY,
  contact_name_display_format VARCHAR(100)
);

CREATE TABLE pref_document_type (
  pref_document_type_id CHAR(36) NOT NULL PRIMARY KEY,
  ext_pc VARCHAR(50),
  ext_type VARCHAR(100)
);

CREATE TABLE sync_deleted_items (
  sync_id_outlook VARCHAR(255),
  user_id CHAR(36),
  item_type VARCHAR(20),
  contact_id CHAR(36),
  email_id CHAR(36),
  event_id INT
);

-- Reference rows
INSERT INTO pref_communication_types (communication_type_id, description, item_image) VALUES
  ('00000002-0000-0000-0000-00000000c001', 'eMail', 2),
  ('00000004-0000-0000-0000-00000000c001', 'Fax', 4),
  ('00000005-0000-0000-0000-00000000c001', 'HomePhone', 5),
  ('00000006-0000-0000-0000-00000000c001', 'Mobile', 6),
  ('00000007-0000-0000-0000-00000000c001', 'Mobile 2', 7),
  ('00000009-0000-0000-0000-00000000c001', 'Pager', 9),
  ('00000010-0000-0000-0000-00000000c001', 'Phone', 10),
  ('00000012-0000-0000-0000-00000000c001', 'WebPage', 12),
  ('00000013-0000-0000-0000-00000000c001', 'BusinessPhone', 13);

INSERT INTO event_type (event_type_id, name) VALUES
  ('00000001-0000-0000-0000-000000000000', 'Appointment'),
  ('00000002-0000-0000-0000-000000000000', 'Timesheet'),
  ('00000003-0000-0000-0000-000000000000', 'Absence'),
  ('00000004-0000-0000-0000-000000000000', 'Todo'),
  ('00000005-0000-0000-0000-000000000000', 'RFI');

INSERT INTO preferences_locale (preferences_locale_id, contact_name_display_format) VALUES
  ('00000001-0000-0000-0000-00000000a001', '<lastname>, <firstname>');
INSERT INTO preferences (preferences_id, preferences_locale_id, doc_storage_path_win) VALUES
  ('00000001-0000-0000-0000-00000000a002', '00000001-0000-0000-0000-00000000a001', '');

INSERT INTO ol_client (ol_client_id, eo_version) VALUES (1, '0');

INSERT INTO value_lists_values (vl_values_id, vl_id, description, sort_order) VALUES
  ('00000019-0001-0000-0000-000000000000', 19, 'Business', 1),
  ('00000019-0002-0000-0000-000000000000', 19, 'Home', 2),
  ('00000019-0003-0000-0000-000000000000', 19, 'Other', 3),
  ('00000020-0001-0000-0000-000000000000', 20, 'Newsletter', 1),
  ('00000020-0002-0000-0000-000000000000', 20, 'Christmas Card', 2);

INSERT INTO pref_document_type (pref_document_type_id, ext_pc, ext_type) VALUES
  ('00000001-0000-0000-0000-00000000d001', 'EML', 'E-Mail'),
  ('00000002-0000-0000-0000-00000000d001', 'PDF', 'PDF Document'),
  ('00000003-0000-0000-0000-00000000d001', 'DOC;DOCX', 'Word Document'),
  ('00000004-0000-0000-0000-00000000d001', 'XLS;XLSX', 'Excel Spreadsheet'),
  ('00000005-0000-0000-0000-00000000d001', 'TXT', 'Text File'),
  ('00000006-0000-0000-0000-00000000d001', 'JPG;JPEG;PNG;GIF', 'Image');
