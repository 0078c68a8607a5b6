' Night Script package
