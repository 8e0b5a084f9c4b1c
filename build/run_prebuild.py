"""Prebuild step: makes the experimental-data catalogue that ThermoFAST-Library embeds.

Reads the dataset documents (build/experimental/*.json) and the legacy tables
(build/experimental/legacy_*.tsv) and writes one SQLite database, PRAGMA user_version 2, in the
layout ExperimentalData/ExperimentalDatabase.cs reads: JSON metadata as node trees, one row per
dataset, its columns, components and phases, and the values in observation_rows plus one
observations_<type> table per dataset type. Values are stored in the units the documents give
(K, MPa, kg/m3 for the comparisons with the model).

A dataset document holds "reference_key", "publication" (key, citation, doi, url, ...) and "dataset":
id, type (a snake-case dataset type such as phase_equilibrium or density), components (built-in
names), phases ([{id, kind, crystal_form}]) or phase, boundary, data_status, notes, source (table,
verification {status, values_origin}), columns ([{name, role, quantity, unit, ...}], one of them
source_row; an uncertainty column has quantity "uncertainty" and names its "target") and data (one
array of numbers per row, in column order). The legacy tables are tab-separated with a header line.

Usage: python build/run_prebuild.py --nodocs [--output PATH]
"""
import argparse
import csv
import glob
import json
import os
import sqlite3
import tempfile

HERE = os.path.dirname(os.path.abspath(__file__))
DATA = os.path.join(HERE, "experimental")
DEFAULT_OUTPUT = os.path.join(HERE, "..", "001_ThermoFAST", "src", "obj", "Catalogue.sqlite")

SCHEMA = """
CREATE TABLE metadata_nodes (id INTEGER PRIMARY KEY, kind TEXT NOT NULL, text_value TEXT, number_value REAL);
CREATE TABLE metadata_members (parent_id INTEGER NOT NULL, child_id INTEGER NOT NULL, name TEXT, ordinal INTEGER NOT NULL);
CREATE TABLE publications (id INTEGER PRIMARY KEY, key TEXT NOT NULL UNIQUE, supplied_key TEXT, citation TEXT,
    supplied_citation TEXT, doi TEXT, url TEXT, jess_id TEXT);
CREATE TABLE processing_outcomes (id INTEGER PRIMARY KEY, reference_key TEXT NOT NULL, dataset_key TEXT NOT NULL,
    status TEXT, input_rows INTEGER NOT NULL, output_rows INTEGER NOT NULL, report_file TEXT, details_id INTEGER NOT NULL,
    UNIQUE (reference_key, dataset_key));
CREATE TABLE datasets (id INTEGER PRIMARY KEY, publication_id INTEGER NOT NULL, type TEXT NOT NULL,
    row_count INTEGER NOT NULL, phase TEXT, boundary TEXT, verification_status TEXT, data_status TEXT, table_label TEXT,
    review_required INTEGER NOT NULL, details_id INTEGER NOT NULL, source_id INTEGER NOT NULL,
    document_id INTEGER NOT NULL, reference_id INTEGER NOT NULL, source_file TEXT);
CREATE TABLE components (id INTEGER PRIMARY KEY, name TEXT NOT NULL UNIQUE);
CREATE TABLE dataset_components (dataset_id INTEGER NOT NULL, component_id INTEGER NOT NULL, ordinal INTEGER NOT NULL);
CREATE TABLE dataset_phases (dataset_id INTEGER NOT NULL, ordinal INTEGER NOT NULL, details_id INTEGER NOT NULL, kind TEXT);
CREATE TABLE column_definitions (id INTEGER PRIMARY KEY, details_id INTEGER NOT NULL, is_identifier INTEGER NOT NULL,
    is_uncertainty INTEGER NOT NULL, quantity TEXT);
CREATE TABLE dataset_columns (dataset_id INTEGER NOT NULL, ordinal INTEGER NOT NULL, definition_id INTEGER NOT NULL,
    storage TEXT NOT NULL, minimum REAL, maximum REAL, available_rows INTEGER NOT NULL);
CREATE TABLE observation_rows (dataset_id INTEGER NOT NULL, ordinal INTEGER NOT NULL, source_row INTEGER NOT NULL,
    PRIMARY KEY (dataset_id, ordinal));
CREATE TABLE composition_values (dataset_id INTEGER NOT NULL, row_ordinal INTEGER NOT NULL, column_ordinal INTEGER NOT NULL,
    value REAL, UNIQUE (dataset_id, row_ordinal, column_ordinal));
CREATE TABLE auxiliary_values (dataset_id INTEGER NOT NULL, row_ordinal INTEGER NOT NULL, column_ordinal INTEGER NOT NULL,
    value REAL, UNIQUE (dataset_id, row_ordinal, column_ordinal));
CREATE TABLE legacy_references (key TEXT PRIMARY KEY, reference TEXT NOT NULL, kind TEXT NOT NULL);
CREATE TABLE legacy_solubility (ordinal INTEGER PRIMARY KEY, comp1 TEXT NOT NULL, comp2 TEXT NOT NULL,
    bibliography_key TEXT, src TEXT, wt REAL, temperature_k REAL, pressure_mpa REAL, x1 REAL, x2 REAL);
CREATE TABLE legacy_hydrate (ordinal INTEGER PRIMARY KEY, comp1 TEXT NOT NULL, comp2 TEXT, src TEXT,
    temperature_k REAL, pressure_mpa REAL, x1 REAL, x2 REAL);
"""

# Keys of a dataset document kept in their own tables rather than in its details node.
OWN_KEYS = ("id", "type", "source", "components", "columns", "data", "phases")


def node(db, value):
    """Stores a JSON value as metadata nodes and returns the id of its root node."""
    if isinstance(value, dict):
        kind, text, number = "object", None, None
    elif isinstance(value, list):
        kind, text, number = "array", None, None
    elif isinstance(value, str):
        kind, text, number = "text", value, None
    elif isinstance(value, bool):
        kind, text, number = "boolean", None, int(value)
    elif isinstance(value, int):
        kind, text, number = "integer", None, value
    elif isinstance(value, float):
        kind, text, number = "real", None, value
    else:
        kind, text, number = "null", None, None
    parent = db.execute("INSERT INTO metadata_nodes (kind, text_value, number_value) VALUES (?, ?, ?)",
                        (kind, text, number)).lastrowid
    members = value.items() if isinstance(value, dict) else enumerate(value) if isinstance(value, list) else ()
    for ordinal, (name, child) in enumerate(members):
        db.execute("INSERT INTO metadata_members VALUES (?, ?, ?, ?)",
                   (parent, node(db, child), name if isinstance(value, dict) else None, ordinal))
    return parent


def identifier(name):
    """Quotes a column name for SQL."""
    return '"' + name.replace('"', '""') + '"'


def add_dataset(db, document, source_file):
    """Adds one dataset document with its publication, outcome, columns and values."""
    reference, dataset = document["reference_key"], document["dataset"]
    publication = document["publication"]
    row = db.execute("SELECT id FROM publications WHERE key=?", (publication["key"],)).fetchone()
    if row is None:
        fields = ("key", "supplied_key", "citation", "supplied_citation", "doi", "url", "jess_id")
        row = (db.execute("INSERT INTO publications (" + ", ".join(fields) + ") VALUES (?, ?, ?, ?, ?, ?, ?)",
                          tuple(publication.get(f) for f in fields)).lastrowid,)
    data, columns, source = dataset["data"], dataset["columns"], dataset["source"]
    dataset_id = db.execute("INSERT INTO processing_outcomes (reference_key, dataset_key, status, input_rows, output_rows,"
                            " report_file, details_id) VALUES (?, ?, 'complete', ?, ?, NULL, ?)",
                            (reference, dataset["id"], len(data), len(data), node(db, {}))).lastrowid
    details = {k: v for k, v in dataset.items() if k not in OWN_KEYS}
    db.execute("INSERT INTO datasets VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, 0, ?, ?, ?, ?, ?)",
               (dataset_id, row[0], dataset["type"], len(data), dataset.get("phase"), dataset.get("boundary"),
                source.get("verification", {}).get("status"), dataset.get("data_status"), source.get("table"),
                node(db, details), node(db, source), node(db, {"schema": "experimental/8"}),
                node(db, {"key": reference}), source_file))
    for ordinal, name in enumerate(dataset["components"]):
        db.execute("INSERT OR IGNORE INTO components (name) VALUES (?)", (name,))
        db.execute("INSERT INTO dataset_components SELECT ?, id, ? FROM components WHERE name=?",
                   (dataset_id, ordinal, name))
    for ordinal, phase in enumerate(dataset.get("phases", [])):
        db.execute("INSERT INTO dataset_phases VALUES (?, ?, ?, ?)", (dataset_id, ordinal, node(db, phase), phase["kind"]))
    # source_row lives in observation_rows; every other column in the table of the dataset's type.
    table = "observations_" + dataset["type"]
    db.execute("CREATE TABLE IF NOT EXISTS " + table + " (dataset_id INTEGER NOT NULL, ordinal INTEGER NOT NULL,"
               " PRIMARY KEY (dataset_id, ordinal))")
    present = {r[1] for r in db.execute("PRAGMA table_info(" + table + ")")}
    for ordinal, column in enumerate(columns):
        name = column["name"]
        if name != "source_row" and name not in present:
            db.execute("ALTER TABLE " + table + " ADD COLUMN " + identifier(name) + " REAL")
        values = [r[ordinal] for r in data if r[ordinal] is not None]
        definition = db.execute("INSERT INTO column_definitions (details_id, is_identifier, is_uncertainty, quantity)"
                                " VALUES (?, ?, ?, ?)",
                                (node(db, column), int(column.get("role") == "identifier"),
                                 int(column.get("quantity") == "uncertainty"), column.get("quantity"))).lastrowid
        db.execute("INSERT INTO dataset_columns VALUES (?, ?, ?, ?, ?, ?, ?)",
                   (dataset_id, ordinal, definition, name, min(values, default=None), max(values, default=None),
                    len(values)))
    names = [c["name"] for c in columns if c["name"] != "source_row"]
    source_row = [c["name"] for c in columns].index("source_row")
    for ordinal, values in enumerate(data):
        db.execute("INSERT INTO observation_rows VALUES (?, ?, ?)", (dataset_id, ordinal, values[source_row]))
        db.execute("INSERT INTO " + table + " (dataset_id, ordinal" + "".join(", " + identifier(n) for n in names) +
                   ") VALUES (?, ?" + ", ?" * len(names) + ")",
                   [dataset_id, ordinal] + [v for c, v in zip(columns, values) if c["name"] != "source_row"])


def add_legacy(db):
    """Copies the legacy tables: the references and solubilities the tuning calculator reads, and the
    hydrate equilibria of the hydrate data catalogue (comp2, x1 and x2 empty for a simple hydrate)."""
    def rows(name):
        with open(os.path.join(DATA, name), newline="", encoding="utf-8") as f:
            return list(csv.DictReader(f, delimiter="\t"))
    for r in rows("legacy_references.tsv"):
        db.execute("INSERT INTO legacy_references VALUES (?, ?, ?)", (r["key"], r["reference"], r["kind"]))
    numbers = ("wt", "temperature_k", "pressure_mpa", "x1", "x2")
    for ordinal, r in enumerate(rows("legacy_solubility.tsv")):
        db.execute("INSERT INTO legacy_solubility VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
                   (ordinal, r["comp1"], r["comp2"], r["bibliography_key"] or None, r["src"] or None) +
                   tuple(float(r[n]) if r[n] else None for n in numbers))
    numbers = ("temperature_k", "pressure_mpa", "x1", "x2")
    for ordinal, r in enumerate(rows("legacy_hydrate.tsv")):
        db.execute("INSERT INTO legacy_hydrate VALUES (?, ?, ?, ?, ?, ?, ?, ?)",
                   (ordinal, r["comp1"], r["comp2"] or None, r["src"] or None) +
                   tuple(float(r[n]) if r[n] else None for n in numbers))


def main():
    parser = argparse.ArgumentParser(description="Makes the experimental-data catalogue.")
    parser.add_argument("--nodocs", action="store_true", help="make the catalogue only (no documentation is made)")
    parser.add_argument("--output", default=DEFAULT_OUTPUT, help="database file to write")
    output = os.path.abspath(parser.parse_args().output)
    os.makedirs(os.path.dirname(output), exist_ok=True)
    # Written under a temporary name and then moved, so a reader never sees half a database.
    handle, temporary = tempfile.mkstemp(suffix=".sqlite", dir=os.path.dirname(output))
    os.close(handle)
    db = sqlite3.connect(temporary)
    try:
        db.executescript(SCHEMA)
        for path in sorted(glob.glob(os.path.join(DATA, "*.json"))):
            with open(path, encoding="utf-8") as f:
                add_dataset(db, json.load(f), os.path.basename(path))
        add_legacy(db)
        db.execute("PRAGMA user_version = 2")
        db.commit()
    finally:
        db.close()
    os.chmod(temporary, 0o644)
    os.replace(temporary, output)


if __name__ == "__main__":
    main()
