CREATE TABLE Scheme (GUID TEXT PRIMARY KEY, Name TEXT NOT NULL DEFAULT '');
CREATE TABLE Params (scheme_guid TEXT NOT NULL, param_type TEXT NOT NULL, name TEXT NOT NULL, value TEXT NOT NULL DEFAULT '');
CREATE TABLE ninja_keys_license_API_IP_restrictions (scheme_guid TEXT NOT NULL, IPs TEXT NOT NULL);
CREATE TABLE ninja_keys_license (license_key TEXT PRIMARY KEY, scheme_guid TEXT NOT NULL, license_count INTEGER NOT NULL, is_active TEXT NOT NULL DEFAULT 'N', customer_number TEXT NOT NULL DEFAULT '', license_date TEXT NOT NULL DEFAULT CURRENT_DATE);
CREATE TABLE ninja_keys_license_phones (license_key TEXT NOT NULL, phone_id TEXT NOT NULL, order_id TEXT, phone_status INTEGER NOT NULL, local_ip TEXT NOT NULL DEFAULT '', win_user TEXT NOT NULL DEFAULT '');
CREATE TABLE ninja_keys_license_log (license_key TEXT NOT NULL, phone_id TEXT NOT NULL, description TEXT NOT NULL, phone_status INTEGER NOT NULL, reason INTEGER NOT NULL, created_at TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP);
