# Stands for the user's own Rhino Python script, which the program asks Rhino to run; this stand-in only prints.
print("genoff.py ran")
