-- The tables that Setup.vb reads and writes through HelpersAutoprov (src/HelpersAutoprov.vb).

-- A scheme's account files, packed into its setup.
CREATE TABLE IF NOT EXISTS scheme_files (
    scheme_guid varchar(64) NOT NULL,
    file_name varchar(260) NOT NULL,
    file_bytes bytea NOT NULL,
    PRIMARY KEY (scheme_guid, file_name)
);

-- What Log.SoftwarePatchVersion and Log.SoftwareSign write.
CREATE TABLE IF NOT EXISTS software_log (
    id serial PRIMARY KEY,
    kind varchar(64) NOT NULL,
    message text,
    logged_at timestamp NOT NULL DEFAULT now()
);
