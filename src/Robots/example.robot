' The example robot: a PIC16F877A with a button, an LED and a two-wheel drive. Pressing the
' button drives the robot forward and lights the LED (see example.asm).
[robot]
name = Example
texture = example.png
width = 60
height = 80
defaultmcu = main

[mcu = 16F877A]
name = main
program = example.hex
programmable = yes

[device = button]
name = button
x = 30
y = 60
diameter = 10
pulldownon = 100

[device = led]
name = led
x = 30
y = 15
size = 8
glow = 20
glowalpha = 160
colouron = FF2020
colouroff = 602020

[device = drive]
name = drive
type = wheels
maxspeed = 0.1
acceleration = 0.2
deceleration = 0.2
maxanglechange = 90

' The button pulls RB0 low against the wire's pull-up
[wire]
connect = main, portb.0
connect = button, out
pullup = 10000

[wire]
connect = main, portb.1
connect = drive, lf
connect = drive, rf

[wire]
connect = main, portb.2
connect = led, anode
