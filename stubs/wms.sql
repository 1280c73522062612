-- Stand-in for the WMS application database that AEServerNET reads and writes, for PostgreSQL 15.
-- It holds the tables and procedures the service calls, as functions of the same names whose
-- arguments carry the parameter names the service passes (without @), the settings rows this
-- machine needs and two report procedures. It is loaded by stubs/start.sh, and loading it again
-- keeps the data. No sample business data: the tests insert their own.

CREATE TABLE IF NOT EXISTS system_config (cfg_code text PRIMARY KEY, cfg_value text);
CREATE TABLE IF NOT EXISTS client_master (client text PRIMARY KEY, client_name text, email text);
CREATE TABLE IF NOT EXISTS client_parameter (client text, customer text DEFAULT '', reference text, param_code text, param_value text);
CREATE TABLE IF NOT EXISTS email_address (client text, customer text DEFAULT '', param_code text, email text);
CREATE TABLE IF NOT EXISTS email_schedule (client text, email_code text, next_due timestamp, due_interval interval, maker text, PRIMARY KEY (client, email_code));
CREATE TABLE IF NOT EXISTS report_procedure (type text, ref_code text, ref_name text, PRIMARY KEY (type, ref_code));
CREATE TABLE IF NOT EXISTS email_queue (row_id serial PRIMARY KEY, sp_name text, client text, param1 text, param2 text, param3 text,
    create_by text, file_attachment text, status text DEFAULT 'NEW');
CREATE TABLE IF NOT EXISTS interface_upload_msg (msg_id serial PRIMARY KEY, client text, file_name text, msg_code integer, message text,
    mailed boolean DEFAULT false);
CREATE TABLE IF NOT EXISTS user_profile (userid text PRIMARY KEY, user_name text, email text);
CREATE TABLE IF NOT EXISTS warehouse (warehouse text PRIMARY KEY, description text);
CREATE TABLE IF NOT EXISTS warehouse_client (warehouse text, client text);
CREATE TABLE IF NOT EXISTS application_log (log_id serial PRIMARY KEY, log_date timestamp DEFAULT now(), userid text, error bigint,
    activity text, msg text, msg2 text);
-- The report tables: stock for the scheduled export, shipped order lines for the queue's mail.
CREATE TABLE IF NOT EXISTS stock_balance (client text, sku text, description text, qty integer);
CREATE TABLE IF NOT EXISTS order_line (client text, order_no text, line_no integer, sku text, description text, qty integer);

-- Settings: the mail sink of stubs/start.sh on this machine, a cycle every 60 seconds.
INSERT INTO system_config VALUES
    ('INTERVAL_EMAIL', '60'), ('EMAIL_SMTP_SERVER', '127.0.0.1'), ('EMAIL_SMTP_PORT', '2525'),
    ('EMAIL_SENDER_NAME', 'WMS Auto Email'), ('EMAIL_SENDER_EMAILADDRESS', 'wms.auto@example.com'),
    ('COMPANY', 'Example Logistics')
ON CONFLICT (cfg_code) DO NOTHING;

CREATE OR REPLACE FUNCTION get_system_config(cfg_code text) RETURNS TABLE (cfg_value text)
LANGUAGE sql AS $$ SELECT c.cfg_value FROM system_config c WHERE c.cfg_code = get_system_config.cfg_code $$;

-- The schedules whose next due time has come.
CREATE OR REPLACE FUNCTION email_schedule_due_get() RETURNS TABLE (client text, email_code text)
LANGUAGE sql AS $$ SELECT s.client, s.email_code FROM email_schedule s WHERE s.next_due <= now() ORDER BY s.next_due $$;

-- Moves the schedule's next due time on by its own interval.
CREATE OR REPLACE FUNCTION email_schedule_next_due_update(client text, email_code text, maker text) RETURNS void
LANGUAGE sql AS $$
    UPDATE email_schedule s SET next_due = s.next_due + s.due_interval, maker = email_schedule_next_due_update.maker
    WHERE s.client = email_schedule_next_due_update.client AND s.email_code = email_schedule_next_due_update.email_code $$;

CREATE OR REPLACE FUNCTION get_report_procedure(type text, ref_code text) RETURNS TABLE (ref_name text)
LANGUAGE sql AS $$ SELECT r.ref_name FROM report_procedure r WHERE r.type = get_report_procedure.type AND r.ref_code = get_report_procedure.ref_code $$;

CREATE OR REPLACE FUNCTION client_parameter_tbl_get(client text, customer text, reference text, param_code text) RETURNS TABLE (param_value text)
LANGUAGE sql AS $$
    SELECT p.param_value FROM client_parameter p
    WHERE p.client = client_parameter_tbl_get.client AND p.customer = client_parameter_tbl_get.customer
      AND p.reference = client_parameter_tbl_get.reference AND p.param_code = client_parameter_tbl_get.param_code $$;

-- Hands out the oldest entry not yet handed out, marking it in the same statement.
CREATE OR REPLACE FUNCTION email_queue_get()
RETURNS TABLE (row_id integer, sp_name text, client text, param1 text, param2 text, param3 text, create_by text, file_attachment text, status text)
LANGUAGE sql AS $$
    UPDATE email_queue q SET status = 'TAKEN'
    WHERE q.row_id = (SELECT n.row_id FROM email_queue n WHERE n.status = 'NEW' ORDER BY n.row_id LIMIT 1 FOR UPDATE SKIP LOCKED)
    RETURNING q.row_id, q.sp_name, q.client, q.param1, q.param2, q.param3, q.create_by, q.file_attachment, q.status $$;

-- Whether a procedure exists, and how many arguments it takes.
CREATE OR REPLACE FUNCTION sql_parameter_count(sql text) RETURNS TABLE (sql_valid text, param_count integer)
LANGUAGE sql AS $$
    SELECT CASE WHEN count(*) > 0 THEN 'Y' ELSE 'N' END, coalesce(max(p.pronargs), 0)::integer
    FROM pg_proc p WHERE p.proname = lower(sql_parameter_count.sql) AND p.pronamespace = 'public'::regnamespace $$;

CREATE OR REPLACE FUNCTION client_interface_get() RETURNS TABLE (client text)
LANGUAGE sql AS $$ SELECT DISTINCT m.client FROM interface_upload_msg m WHERE NOT m.mailed ORDER BY m.client $$;

-- The client's messages not yet mailed, marked mailed. dir_len characters are cut from the front
-- of each file name.
CREATE OR REPLACE FUNCTION email_interface_upload_msg_get(userid text, client text, dir_len integer)
RETURNS TABLE (email_line1 text, email_line2 text, header1 text, detail1 text)
LANGUAGE sql AS $$
    WITH m AS (
        UPDATE interface_upload_msg u SET mailed = true
        WHERE u.client = email_interface_upload_msg_get.client AND NOT u.mailed
        RETURNING u.msg_id, u.file_name, u.msg_code, u.message)
    SELECT 'Interface upload messages for client ' || email_interface_upload_msg_get.client || ':',
           (SELECT count(*) FROM m) || ' message(s)',
           'Msg Code | File | Message',
           m.msg_code || ' | ' || substr(coalesce(m.file_name, ''), email_interface_upload_msg_get.dir_len + 1) || ' | ' || m.message || chr(13)
    FROM m ORDER BY m.msg_id $$;

CREATE OR REPLACE FUNCTION get_user_profile(userid text) RETURNS TABLE (username text)
LANGUAGE sql AS $$ SELECT u.user_name FROM user_profile u WHERE u.userid = get_user_profile.userid $$;

CREATE OR REPLACE FUNCTION employee_master_field_get(company text, employee_code text) RETURNS TABLE (email text)
LANGUAGE sql AS $$ SELECT u.email FROM user_profile u WHERE u.userid = employee_master_field_get.employee_code $$;

CREATE OR REPLACE FUNCTION email_address_get(client text, customer text, param_code text) RETURNS TABLE (email text)
LANGUAGE sql AS $$
    SELECT a.email FROM email_address a
    WHERE a.client = email_address_get.client AND a.customer = email_address_get.customer AND a.param_code = email_address_get.param_code $$;

-- The service passes the client code as @warehouse.
CREATE OR REPLACE FUNCTION warehouse_client_get(warehouse text) RETURNS TABLE (warehouse text)
LANGUAGE sql AS $$ SELECT w.warehouse FROM warehouse_client w WHERE w.client = warehouse_client_get.warehouse $$;

CREATE OR REPLACE FUNCTION get_warehouse(warehouse text) RETURNS TABLE (description text)
LANGUAGE sql AS $$ SELECT w.description FROM warehouse w WHERE w.warehouse = get_warehouse.warehouse $$;

CREATE OR REPLACE FUNCTION ins_application_log(userid text, error bigint, activity text, msg text, msg2 text) RETURNS void
LANGUAGE sql AS $$ INSERT INTO application_log (userid, error, activity, msg, msg2) VALUES ($1, $2, $3, $4, $5) $$;

-- One field of the client's row, the field named by its column name.
CREATE OR REPLACE FUNCTION client_master_field_get(client text, field_name text) RETURNS TABLE (data_string text)
LANGUAGE plpgsql AS $$
BEGIN
    RETURN QUERY EXECUTE format('SELECT %I::text FROM client_master WHERE client = $1', lower(field_name)) USING client;
END $$;

-- Report for schedules: the client's stock, a row per SKU.
CREATE OR REPLACE FUNCTION rpt_stock_balance(client text) RETURNS TABLE (sku text, description text, qty integer)
LANGUAGE sql AS $$ SELECT s.sku, s.description, s.qty FROM stock_balance s WHERE s.client = rpt_stock_balance.client ORDER BY s.sku $$;

-- Report for the queue: a shipped order, a row per order line, sent by the entry's creator to the
-- client's ORDER_SHIPPED address.
CREATE OR REPLACE FUNCTION rpt_order_shipped(client text, order_no text, create_by text)
RETURNS TABLE (sender_name text, sender_email text, send_to text, email_subject text, upp_section text, low_section text, detail text, item_description text)
LANGUAGE sql AS $$
    SELECT u.user_name, u.email, a.email, 'Order ' || l.order_no || ' shipped',
           'Order ' || l.order_no || ' of ' || c.client_name || ' has been shipped:' || chr(13) || chr(10) || chr(13) || chr(10),
           'Lines: ' || count(*) OVER (),
           l.line_no || '. ' || l.sku || ' x ' || l.qty, l.description
    FROM order_line l
    JOIN client_master c ON c.client = l.client
    LEFT JOIN user_profile u ON u.userid = rpt_order_shipped.create_by
    LEFT JOIN email_address a ON a.client = l.client AND a.customer = '' AND a.param_code = 'ORDER_SHIPPED'
    WHERE l.client = rpt_order_shipped.client AND l.order_no = rpt_order_shipped.order_no
    ORDER BY l.line_no $$;
