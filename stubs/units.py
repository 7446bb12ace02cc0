"""Reads the simulated units file (stubs/units.txt, or the file SYRILIA_UNITS names) for the
Python stand-ins in stubs/. Each unit is a dict of the file's keys, with defaults filled in."""
import os

DEFAULTS = {"pid": "0004", "usb": "3", "mode": "running", "input": "none", "fx3": "1.0",
            "fpga": "none", "edid": "1", "flash": "M25P80", "working": "yes"}


def units_file():
    return os.environ.get("SYRILIA_UNITS") or os.path.join(os.path.dirname(os.path.realpath(__file__)), "units.txt")


def load():
    units = []
    try:
        with open(units_file()) as f:
            lines = f.read().splitlines()
    except OSError:
        return units
    for line in lines:
        words = line.split()
        if not words or words[0] != "unit":
            continue
        unit = dict(DEFAULTS)
        unit.update(w.split("=", 1) for w in words[1:] if "=" in w)
        unit["pid"] = unit["pid"].lower()
        units.append(unit)
    return units
