-- Schema of the autoprov database (SQLite). Dates are stored as text, 'yyyy-MM-dd HH:mm:ss'.

CREATE TABLE IF NOT EXISTS ninja_keys_license_codes (
    guid TEXT PRIMARY KEY,
    license_key TEXT NOT NULL UNIQUE,
    customer_guid TEXT NOT NULL DEFAULT '',
    customer_number TEXT NOT NULL DEFAULT '',
    invoice_number TEXT NOT NULL DEFAULT '',
    scheme_guid TEXT NOT NULL,
    brand_id INTEGER NOT NULL DEFAULT 0,
    is_test_key INTEGER NOT NULL DEFAULT 0,
    is_active INTEGER NOT NULL DEFAULT 1,
    deleted INTEGER NOT NULL DEFAULT 0,
    license_date DATETIME,
    valid_until DATETIME,
    requested_on DATETIME,
    license_counter INTEGER NOT NULL DEFAULT 1,
    changed_on DATETIME NOT NULL DEFAULT (datetime('now', 'localtime'))
);

CREATE TABLE IF NOT EXISTS ninja_keys_license_codes_phoneids (
    guid TEXT PRIMARY KEY,
    license_guid TEXT NOT NULL,
    phone_id TEXT NOT NULL,
    phone_status INTEGER NOT NULL DEFAULT 0, -- 0 registered, 1 unregistered
    changed_on DATETIME NOT NULL DEFAULT (datetime('now', 'localtime'))
);

CREATE TABLE IF NOT EXISTS ninja_keys_license_codes_params (
    guid TEXT PRIMARY KEY,
    license_guid TEXT NOT NULL,
    name TEXT NOT NULL,
    value TEXT,
    changed_on DATETIME NOT NULL DEFAULT (datetime('now', 'localtime'))
);

-- phone IDs removed here, so that a partner server's sync removes them too
CREATE TABLE IF NOT EXISTS phoneids_deleted (
    guid TEXT PRIMARY KEY,
    deleted_on DATETIME NOT NULL
);

CREATE TABLE IF NOT EXISTS schemes (
    guid TEXT PRIMARY KEY,
    active INTEGER NOT NULL DEFAULT 1,
    valid_until DATETIME,
    trial_days INTEGER NOT NULL DEFAULT 0,
    cisco_miaucsta INTEGER NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS profiles (
    scheme_guid TEXT PRIMARY KEY
);

CREATE TABLE IF NOT EXISTS profile_params (
    scheme_guid TEXT NOT NULL,
    name TEXT NOT NULL,
    value TEXT,
    PRIMARY KEY (scheme_guid, name)
);

CREATE TABLE IF NOT EXISTS param_definitions (
    group_id TEXT NOT NULL,
    param_name TEXT NOT NULL,
    bit_pattern TEXT
);

CREATE TABLE IF NOT EXISTS licensing_window (
    scheme_guid TEXT NOT NULL,
    machine_id TEXT NOT NULL,
    shown INTEGER NOT NULL,
    robo_time_stamp DATETIME NOT NULL
);

CREATE TABLE IF NOT EXISTS poll_requests (
    machine_id TEXT,
    lcid INTEGER,
    scheme_guid TEXT,
    account_guid TEXT,
    is_demo INTEGER,
    license_level INTEGER,
    requested_on DATETIME NOT NULL
);

CREATE TABLE IF NOT EXISTS logs (
    source TEXT,
    message TEXT,
    logged_on DATETIME NOT NULL
);
