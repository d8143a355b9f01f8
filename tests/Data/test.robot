' A robot with one of each device, for the loading tests
[robot]
name = Test
texture = example.png
width = 60
height = 80
defaultmcu = main

[mcu = 16F877A]
name = main
program = ../Data/led14.hex

[device = led]
name = led
x = 30
y = 15
size = 8
glow = 20
glowalpha = 128
colouron = FF0000
colouroff = 400000

[device = button]
name = button
x = 30
y = 60
diameter = 10
pulldownon = 100

[device = drive]
name = drive
maxspeed = 0.1
acceleration = 0.2
deceleration = 0.2

[device = keypad]
name = keypad
x = 5
y = 30
width = 30
height = 30
buttonwidth = 10
buttonheight = 10
rows = 2
columns = 2

[wire]
connect = main, portb.2
connect = led, anode

[wire]
connect = main, portb.0
connect = button, out
pullup = 10000

[wire]
connect = main, portb.1
connect = drive, lf

[wire]
connect = keypad, row1
pullup = 10000

[wire]
connect = keypad, col1
pulldown = 100000
