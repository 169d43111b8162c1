-- Stand-in database that the program updates, named in src/conexao_db.ini.
ALTER USER postgres PASSWORD 'postgres';
SELECT 'CREATE DATABASE interlaken' WHERE NOT EXISTS (SELECT FROM pg_database WHERE datname = 'interlaken')\gexec
\c interlaken
CREATE TABLE IF NOT EXISTS configs (nome text, valor text);
